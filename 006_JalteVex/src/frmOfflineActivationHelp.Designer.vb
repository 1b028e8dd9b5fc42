<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmOfflineActivationHelp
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        TableLayoutPanel1 = New TableLayoutPanel()
        Cancel_Button = New Button()
        lblHWID = New Label()
        txtHWID = New TextBox()
        txtASURL = New TextBox()
        lblOfflineServer = New Label()
        lblVisitServer = New Label()
        lblCopyFile = New Label()
        TableLayoutPanel1.SuspendLayout()
        SuspendLayout()
        '
        'TableLayoutPanel1
        '
        TableLayoutPanel1.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        TableLayoutPanel1.ColumnCount = 2
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        TableLayoutPanel1.Controls.Add(Cancel_Button, 1, 0)
        TableLayoutPanel1.Location = New Point(350, 239)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 1
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        TableLayoutPanel1.Size = New Size(173, 33)
        TableLayoutPanel1.TabIndex = 0
        '
        'Cancel_Button
        '
        Cancel_Button.Anchor = AnchorStyles.None
        Cancel_Button.DialogResult = DialogResult.Cancel
        Cancel_Button.Location = New Point(90, 3)
        Cancel_Button.Name = "Cancel_Button"
        Cancel_Button.Size = New Size(78, 27)
        Cancel_Button.TabIndex = 1
        Cancel_Button.Text = "Close"
        '
        'lblHWID
        '
        lblHWID.AutoSize = True
        lblHWID.Font = New Font("Segoe UI Semibold", 9.75F, FontStyle.Bold, GraphicsUnit.Point, CByte(238))
        lblHWID.Location = New Point(12, 9)
        lblHWID.Name = "lblHWID"
        lblHWID.Size = New Size(207, 23)
        lblHWID.TabIndex = 1
        lblHWID.Text = "1. Note your hardware ID:"
        '
        'txtHWID
        '
        txtHWID.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txtHWID.Location = New Point(16, 34)
        txtHWID.Name = "txtHWID"
        txtHWID.ReadOnly = True
        txtHWID.Size = New Size(507, 27)
        txtHWID.TabIndex = 2
        '
        'txtASURL
        '
        txtASURL.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txtASURL.Location = New Point(16, 87)
        txtASURL.Name = "txtASURL"
        txtASURL.ReadOnly = True
        txtASURL.Size = New Size(507, 27)
        txtASURL.TabIndex = 4
        '
        'lblOfflineServer
        '
        lblOfflineServer.AutoSize = True
        lblOfflineServer.Font = New Font("Segoe UI Semibold", 9.75F, FontStyle.Bold, GraphicsUnit.Point, CByte(238))
        lblOfflineServer.Location = New Point(12, 63)
        lblOfflineServer.Name = "lblOfflineServer"
        lblOfflineServer.Size = New Size(278, 23)
        lblOfflineServer.TabIndex = 3
        lblOfflineServer.Text = "2. Note offline activation form URL"
        '
        'lblVisitServer
        '
        lblVisitServer.Font = New Font("Segoe UI Semibold", 9.75F, FontStyle.Bold, GraphicsUnit.Point, CByte(238))
        lblVisitServer.Location = New Point(12, 118)
        lblVisitServer.Name = "lblVisitServer"
        lblVisitServer.Size = New Size(508, 57)
        lblVisitServer.TabIndex = 5
        lblVisitServer.Text = "3. Visit offline activation form on any other online computer, use hardware ID abo" &
    "ve and get license file for this PC."
        '
        'lblCopyFile
        '
        lblCopyFile.Font = New Font("Segoe UI Semibold", 9.75F, FontStyle.Bold, GraphicsUnit.Point, CByte(238))
        lblCopyFile.Location = New Point(12, 175)
        lblCopyFile.Name = "lblCopyFile"
        lblCopyFile.Size = New Size(511, 61)
        lblCopyFile.TabIndex = 6
        lblCopyFile.Text = "4. Copy the activation file (using USB drive, etc) to offline computer and use it."
        '
        'frmOfflineActivationHelp
        '
        AutoScaleDimensions = New SizeF(120F, 120F)
        AutoScaleMode = AutoScaleMode.Dpi
        CancelButton = Cancel_Button
        ClientSize = New Size(534, 283)
        Controls.Add(lblCopyFile)
        Controls.Add(lblVisitServer)
        Controls.Add(txtASURL)
        Controls.Add(lblOfflineServer)
        Controls.Add(txtHWID)
        Controls.Add(lblHWID)
        Controls.Add(TableLayoutPanel1)
        Font = New Font("Segoe UI", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(238))
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmOfflineActivationHelp"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "How to activate license for offline computer"
        TableLayoutPanel1.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()

    End Sub

    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents Cancel_Button As Button
    Friend WithEvents lblHWID As Label
    Friend WithEvents txtHWID As TextBox
    Friend WithEvents txtASURL As TextBox
    Friend WithEvents lblOfflineServer As Label
    Friend WithEvents lblVisitServer As Label
    Friend WithEvents lblCopyFile As Label
End Class
