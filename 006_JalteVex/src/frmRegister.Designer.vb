<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRegister
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.gpbSerial = New System.Windows.Forms.GroupBox()
        Me.txtSerial = New System.Windows.Forms.TextBox()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.btnBuyNow = New System.Windows.Forms.Button()
        Me.gpbEmail = New System.Windows.Forms.GroupBox()
        Me.txtEmail = New System.Windows.Forms.TextBox()
        Me.lblLicenseFromFile = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.btnMigrate = New System.Windows.Forms.Button()
        Me.btnOffline = New System.Windows.Forms.Button()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnAutoActivate = New System.Windows.Forms.Button()
        Me.btnDeleteLocal = New System.Windows.Forms.Button()
        Me.btnCopyHWID = New System.Windows.Forms.Button()
        Me.btnOfflineForm = New System.Windows.Forms.Button()
        Me.pbMore = New System.Windows.Forms.PictureBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.TableLayoutPanel1.SuspendLayout()
        Me.gpbSerial.SuspendLayout()
        Me.gpbEmail.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FlowLayoutPanel1.SuspendLayout()
        CType(Me.pbMore, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.btnOK, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnCancel, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(422, 125)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(214, 36)
        Me.TableLayoutPanel1.TabIndex = 2
        '
        'btnOK
        '
        Me.btnOK.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnOK.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.btnOK.Location = New System.Drawing.Point(3, 3)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(100, 30)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "Register"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.btnCancel.Location = New System.Drawing.Point(110, 3)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(100, 30)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        '
        'gpbSerial
        '
        Me.gpbSerial.Controls.Add(Me.txtSerial)
        Me.gpbSerial.Location = New System.Drawing.Point(106, 42)
        Me.gpbSerial.Name = "gpbSerial"
        Me.gpbSerial.Size = New System.Drawing.Size(530, 55)
        Me.gpbSerial.TabIndex = 0
        Me.gpbSerial.TabStop = False
        Me.gpbSerial.Text = "Serial number"
        '
        'txtSerial
        '
        Me.txtSerial.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSerial.Location = New System.Drawing.Point(3, 23)
        Me.txtSerial.Name = "txtSerial"
        Me.txtSerial.Size = New System.Drawing.Size(524, 27)
        Me.txtSerial.TabIndex = 0
        '
        'lblProgress
        '
        Me.lblProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblProgress.Font = New System.Drawing.Font("Segoe UI Semibold", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblProgress.Location = New System.Drawing.Point(109, 12)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(524, 26)
        Me.lblProgress.TabIndex = 2
        Me.lblProgress.Text = "Please enter your license."
        '
        'btnBuyNow
        '
        Me.btnBuyNow.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnBuyNow.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.btnBuyNow.Location = New System.Drawing.Point(12, 128)
        Me.btnBuyNow.Name = "btnBuyNow"
        Me.btnBuyNow.Size = New System.Drawing.Size(120, 30)
        Me.btnBuyNow.TabIndex = 3
        Me.btnBuyNow.Text = "Buy license"
        '
        'gpbEmail
        '
        Me.gpbEmail.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.gpbEmail.Controls.Add(Me.txtEmail)
        Me.gpbEmail.Location = New System.Drawing.Point(106, 42)
        Me.gpbEmail.Name = "gpbEmail"
        Me.gpbEmail.Size = New System.Drawing.Size(530, 55)
        Me.gpbEmail.TabIndex = 1
        Me.gpbEmail.TabStop = False
        Me.gpbEmail.Text = "E-mail"
        Me.gpbEmail.Visible = False
        '
        'txtEmail
        '
        Me.txtEmail.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtEmail.Location = New System.Drawing.Point(3, 23)
        Me.txtEmail.Name = "txtEmail"
        Me.txtEmail.Size = New System.Drawing.Size(524, 27)
        Me.txtEmail.TabIndex = 0
        '
        'lblLicenseFromFile
        '
        Me.lblLicenseFromFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLicenseFromFile.AutoSize = True
        Me.lblLicenseFromFile.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblLicenseFromFile.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblLicenseFromFile.ForeColor = System.Drawing.Color.Blue
        Me.lblLicenseFromFile.Location = New System.Drawing.Point(109, 100)
        Me.lblLicenseFromFile.Name = "lblLicenseFromFile"
        Me.lblLicenseFromFile.Size = New System.Drawing.Size(152, 20)
        Me.lblLicenseFromFile.TabIndex = 4
        Me.lblLicenseFromFile.Text = "Load license from file"
        Me.lblLicenseFromFile.Visible = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.newkey
        Me.PictureBox1.Location = New System.Drawing.Point(12, 18)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(80, 80)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 5
        Me.PictureBox1.TabStop = False
        '
        'btnMigrate
        '
        Me.btnMigrate.Location = New System.Drawing.Point(3, 3)
        Me.btnMigrate.Name = "btnMigrate"
        Me.btnMigrate.Size = New System.Drawing.Size(120, 25)
        Me.btnMigrate.TabIndex = 7
        Me.btnMigrate.Text = "Migrate license"
        Me.btnMigrate.UseVisualStyleBackColor = True
        '
        'btnOffline
        '
        Me.btnOffline.Location = New System.Drawing.Point(129, 3)
        Me.btnOffline.Name = "btnOffline"
        Me.btnOffline.Size = New System.Drawing.Size(120, 25)
        Me.btnOffline.TabIndex = 8
        Me.btnOffline.Text = "Offline activation"
        Me.btnOffline.UseVisualStyleBackColor = True
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnMigrate)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnOffline)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnAutoActivate)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnDeleteLocal)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnCopyHWID)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnOfflineForm)
        Me.FlowLayoutPanel1.Font = New System.Drawing.Font("Segoe UI", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(9, 165)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(639, 32)
        Me.FlowLayoutPanel1.TabIndex = 9
        Me.FlowLayoutPanel1.Visible = False
        '
        'btnAutoActivate
        '
        Me.btnAutoActivate.Location = New System.Drawing.Point(255, 3)
        Me.btnAutoActivate.Name = "btnAutoActivate"
        Me.btnAutoActivate.Size = New System.Drawing.Size(120, 25)
        Me.btnAutoActivate.TabIndex = 9
        Me.btnAutoActivate.Text = "Auto activation"
        Me.btnAutoActivate.UseVisualStyleBackColor = True
        '
        'btnDeleteLocal
        '
        Me.btnDeleteLocal.Location = New System.Drawing.Point(381, 3)
        Me.btnDeleteLocal.Name = "btnDeleteLocal"
        Me.btnDeleteLocal.Size = New System.Drawing.Size(120, 25)
        Me.btnDeleteLocal.TabIndex = 10
        Me.btnDeleteLocal.Text = "Clear cache"
        Me.btnDeleteLocal.UseVisualStyleBackColor = True
        '
        'btnCopyHWID
        '
        Me.btnCopyHWID.Location = New System.Drawing.Point(507, 3)
        Me.btnCopyHWID.Name = "btnCopyHWID"
        Me.btnCopyHWID.Size = New System.Drawing.Size(120, 25)
        Me.btnCopyHWID.TabIndex = 11
        Me.btnCopyHWID.Text = "Copy HWID"
        Me.btnCopyHWID.UseVisualStyleBackColor = True
        '
        'btnOfflineForm
        '
        Me.btnOfflineForm.Location = New System.Drawing.Point(3, 34)
        Me.btnOfflineForm.Name = "btnOfflineForm"
        Me.btnOfflineForm.Size = New System.Drawing.Size(120, 25)
        Me.btnOfflineForm.TabIndex = 12
        Me.btnOfflineForm.Text = "Get offline license"
        Me.btnOfflineForm.UseVisualStyleBackColor = True
        Me.btnOfflineForm.Visible = False
        '
        'pbMore
        '
        Me.pbMore.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbMore.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbMore.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pbMore.Image = My.Resources.Resources.settings2
        Me.pbMore.Location = New System.Drawing.Point(386, 128)
        Me.pbMore.Name = "pbMore"
        Me.pbMore.Size = New System.Drawing.Size(30, 30)
        Me.pbMore.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbMore.TabIndex = 10
        Me.pbMore.TabStop = False
        '
        'frmRegister
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(651, 204)
        Me.Controls.Add(Me.pbMore)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.lblLicenseFromFile)
        Me.Controls.Add(Me.gpbEmail)
        Me.Controls.Add(Me.btnBuyNow)
        Me.Controls.Add(Me.lblProgress)
        Me.Controls.Add(Me.gpbSerial)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRegister"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Register license"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.gpbSerial.ResumeLayout(False)
        Me.gpbSerial.PerformLayout()
        Me.gpbEmail.ResumeLayout(False)
        Me.gpbEmail.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        CType(Me.pbMore, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Public WithEvents btnOK As System.Windows.Forms.Button
    Public WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents gpbSerial As System.Windows.Forms.GroupBox
    Friend WithEvents txtSerial As System.Windows.Forms.TextBox
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Public WithEvents btnBuyNow As System.Windows.Forms.Button
    Friend WithEvents gpbEmail As System.Windows.Forms.GroupBox
    Friend WithEvents txtEmail As System.Windows.Forms.TextBox
    Friend WithEvents lblLicenseFromFile As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents btnMigrate As System.Windows.Forms.Button
    Friend WithEvents btnOffline As System.Windows.Forms.Button
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents btnAutoActivate As System.Windows.Forms.Button
    Friend WithEvents btnDeleteLocal As System.Windows.Forms.Button
    Friend WithEvents btnCopyHWID As System.Windows.Forms.Button
    Friend WithEvents pbMore As System.Windows.Forms.PictureBox
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents btnOfflineForm As Button
End Class
