<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmNagScreen
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        lblMain = New Label()
        GroupBox1 = New GroupBox()
        lblMoreInfo = New Label()
        lblLink = New LinkLabel()
        Button1 = New Button()
        Button2 = New Button()
        Timer1 = New System.Windows.Forms.Timer(components)
        GroupBox1.SuspendLayout()
        SuspendLayout()
        '
        'lblMain
        '
        lblMain.Font = New Font("Segoe UI", 10.2F, FontStyle.Bold)
        lblMain.Location = New Point(12, 12)
        lblMain.Name = "lblMain"
        lblMain.Size = New Size(436, 50)
        lblMain.TabIndex = 0
        '
        'GroupBox1
        '
        GroupBox1.Controls.Add(lblMoreInfo)
        GroupBox1.Controls.Add(lblLink)
        GroupBox1.Location = New Point(12, 70)
        GroupBox1.Name = "GroupBox1"
        GroupBox1.Size = New Size(436, 115)
        GroupBox1.TabIndex = 1
        GroupBox1.TabStop = False
        '
        'lblMoreInfo
        '
        lblMoreInfo.Location = New Point(10, 22)
        lblMoreInfo.Name = "lblMoreInfo"
        lblMoreInfo.Size = New Size(416, 60)
        lblMoreInfo.TabIndex = 0
        '
        'lblLink
        '
        lblLink.AutoSize = True
        lblLink.Location = New Point(10, 88)
        lblLink.Name = "lblLink"
        lblLink.TabIndex = 1
        lblLink.TabStop = True
        '
        'Button1
        '
        Button1.Location = New Point(328, 198)
        Button1.Name = "Button1"
        Button1.Size = New Size(120, 30)
        Button1.TabIndex = 3
        Button1.Text = "Close"
        '
        'Button2
        '
        Button2.Location = New Point(12, 198)
        Button2.Name = "Button2"
        Button2.Size = New Size(180, 30)
        Button2.TabIndex = 2
        '
        'Timer1
        '
        Timer1.Interval = 1000
        '
        'frmNagScreen
        '
        AutoScaleDimensions = New SizeF(7.0F, 15.0F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(460, 240)
        Controls.Add(lblMain)
        Controls.Add(GroupBox1)
        Controls.Add(Button2)
        Controls.Add(Button1)
        Font = New Font("Segoe UI", 9.0F)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmNagScreen"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        GroupBox1.ResumeLayout(False)
        GroupBox1.PerformLayout()
        ResumeLayout(False)

    End Sub

    Friend WithEvents lblMain As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents lblMoreInfo As Label
    Friend WithEvents lblLink As LinkLabel
    Friend WithEvents Button1 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
End Class
