''' <summary>
''' Modal nag screen (TLLInterface.ShowNagScreen). It can be closed once intWaitInterval seconds have
''' run down; the link opens strLink and Button2 opens the registration form through tlli.
''' </summary>
Public Class frmNagScreen

    Public intWaitInterval As Integer = 0
    Public strLink As String = ""
    Public tlli As EasyIntegration.TLLInterface = Nothing
    Private strCloseText As String = ""

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub frmNagScreen_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        strCloseText = Button1.Text
        ShowWaitInterval()
        If intWaitInterval > 0 Then Timer1.Start()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        intWaitInterval -= 1
        If intWaitInterval <= 0 Then Timer1.Stop()
        ShowWaitInterval()
    End Sub

    Private Sub ShowWaitInterval()
        Button1.Text = If(intWaitInterval > 0, strCloseText & " (" & intWaitInterval & ")", strCloseText)
        Button1.Enabled = intWaitInterval <= 0
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Close()
    End Sub

    Private Sub frmNagScreen_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The user cannot close the screen before the wait interval has run down.
        If intWaitInterval > 0 AndAlso e.CloseReason = CloseReason.UserClosing Then e.Cancel = True
    End Sub

    Private Sub lblLink_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblLink.LinkClicked
        Process.Start(strLink)
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' A licence registered in the form ends the nag screen at once.
        If tlli.ShowRegistrationForm() = DialogResult.OK Then
            intWaitInterval = 0
            DialogResult = DialogResult.OK
        End If
    End Sub

End Class
