Imports RulesEngine.Models

''' <summary>
''' Settings of a remote server. Declared for Http.settings; nothing fills it yet.
''' </summary>
Public Class RemoteServerSettings
End Class

''' <summary>
''' A Wheatstone blade: the key of RaldaLia.wheatstoneblades, whose value is its TCPConnection.
''' </summary>
Public Class WheatstoneBlade
    Public _guid As String = Guid.NewGuid().ToString
    Public name As String = ""
    Public sliocount As Integer
    Public model As String = ""
    Public version As String = ""
End Class

''' <summary>
''' The RulesEngine over the workflows it was given; GetWorkflows hands them back (SaveSettings
''' writes one rules file each).
''' </summary>
Public Class RaldaLiaRulesEngine
    Inherits Global.RulesEngine.RulesEngine

    Private ReadOnly workflows As List(Of Workflow)

    Public Sub New(workflows As List(Of Workflow), Optional settings As ReSettings = Nothing)
        MyBase.New(workflows.ToArray(), settings)
        Me.workflows = workflows
    End Sub

    Public Function GetWorkflows() As List(Of Workflow)
        Return workflows
    End Function
End Class
