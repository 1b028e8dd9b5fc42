''' <summary>
''' Dialog form that builds its controls when constructed and, on cancel, closes itself so the
''' caller gets DialogResult.Cancel.
''' </summary>
Friend Class frmOfflineActivationHelp

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub frmOfflineActivationHelp_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
