''' <summary>
''' Licence content: its owner, whether it is a demo and the hardware ID it is bound to.
''' </summary>
Public Class License

    Public Property OwnerName As String = ""

    Public Property IsDemo As Boolean = False

    ''' <summary>
    ''' Hardware ID of the only computer the licence is valid on.
    ''' </summary>
    Public Property HWID As String = ""

End Class
