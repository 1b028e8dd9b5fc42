' Drives a license registration dialog that first tries automatic hardware-ID activation against
' an activation server, then lets the user enter a serial online or a license offline. Long calls
' into ActualTLLInterface run on worker threads tracked in lstThreads, and those threads set
' control properties directly. Each attempt ends in ShowCompletedForm, which swaps the input
' controls for a result message. MyDR carries the outcome to FormClosing, so the caller of
' ShowDialog sees OK only after a successful serial or offline registration. FlowLayoutPanel1
' holds the management buttons and is folded and unfolded by the paired ShowLess and ShowMore
' calls.
Imports System.Threading

Friend Class frmRegister

    Private Delegate Sub MethodInvoker()
    ''' <summary>
    ''' Holds every worker thread started by the Async methods so FormClosing can abort any still
    ''' running; entries are never removed.
    ''' </summary>
    Private lstThreads As List(Of System.Threading.Thread) = New List(Of System.Threading.Thread)
    ''' <summary>
    ''' Copied into DialogResult on closing; only ActivateSerial and ActivateOffline set it to OK.
    ''' </summary>
    Private MyDR As Windows.Forms.DialogResult = Windows.Forms.DialogResult.Cancel
    ''' <summary>
    ''' An empty value hides btnBuyNow in PrepareForm; otherwise it is handed to Process.Start as
    ''' is.
    ''' </summary>
    Friend Property BuyNowURL As String = ""
    ''' <summary>
    ''' Must be assigned before the form loads, because PrepareForm and LoadLanguage's callers
    ''' dereference it without a null check.
    ''' </summary>
    Friend Property ActualTLLInterface As EasyIntegration.TLLInterface = Nothing
    ''' <summary>
    ''' Indexed directly from 1 to 35, so a list with fewer than 36 entries throws
    ''' ArgumentOutOfRangeException when the form loads or a later step reads a missing index.
    ''' </summary>
    Friend Property Translations As New List(Of String)
    ''' <summary>
    ''' When True, neither loading nor btnAutoActivate starts the hardware-ID activation thread; the
    ''' serial box is shown instead.
    ''' </summary>
    Friend Property DisableAutoActivation As Boolean = False

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Chooses what OK does: PrepareForm sets it True when a server URL is configured, and
    ''' SwitchToOffline sets it back to False.
    ''' </summary>
    Private isOnline As Boolean = False
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If isOnline Then
            AsyncActivateSerial()
        Else
            AsyncActivateOffline()
        End If
    End Sub
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
    Private Sub frmRegister_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Runs on every close path, including btnCancel, so the result always reflects the last
        ' successful registration.
        Me.DialogResult = MyDR
        e.Cancel = False
        Try
            ' Each abort is wrapped on its own so one failing thread does not stop the rest from
            ' being aborted.
            For Each th As System.Threading.Thread In lstThreads
                Try
                    th.Abort()
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception

        End Try

    End Sub
    Private Sub frmRegister_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Turns off the cross-thread checks so the worker methods can assign control properties
        ' without marshalling.
        Control.CheckForIllegalCrossThreadCalls = False
        ' Captions come first because PrepareForm overwrites some of them, such as gpbSerial.Text
        ' in SwitchToOffline.
        LoadLanguage()
        PrepareForm()
    End Sub
    Private Sub LoadLanguage()
        gpbEmail.Text = Translations.Item(13)
        gpbSerial.Text = Translations.Item(14)
        btnCancel.Text = Translations.Item(15)
        btnOK.Text = Translations.Item(16)
        btnBuyNow.Text = Translations.Item(17)
        lblLicenseFromFile.Text = Translations.Item(18)
        ToolTip1.SetToolTip(pbMore, Translations.Item(20))
        btnMigrate.Text = Translations.Item(21)
        btnOffline.Text = Translations.Item(22)
        btnAutoActivate.Text = Translations.Item(23)
        btnDeleteLocal.Text = Translations.Item(24)
        btnCopyHWID.Text = Translations.Item(25)
        btnOfflineForm.Text = Translations.Item(29) 'gen offline license 
    End Sub
    Private Sub PrepareForm()
        ' Folds the management panel once at load; later calls are guarded by
        ' FlowLayoutPanel1.Visible so ShowLess and ShowMore stay paired.
        ShowLess()
        If BuyNowURL = "" Then btnBuyNow.Visible = False
        ' A non-demo license already present goes straight to the activated view and skips all
        ' activation attempts.
        If ActualTLLInterface.MyLicense IsNot Nothing AndAlso Not ActualTLLInterface.MyLicense.IsDemo Then
            ShowActivatedForm()
            Exit Sub
        End If
        ' The server counts as active only when the URL is neither empty nor the fixed demo
        ' address, the same test IsActivationServerEnabled repeats.
        If ActualTLLInterface.InitChunk.APIURL <> "" And ActualTLLInterface.InitChunk.APIURL <> "https://tlldemo.example/" Then
            'Active server
            isOnline = True
            ' Reaching here means no non-demo license exists, so there is nothing to migrate yet.
            btnMigrate.Enabled = False
            If ActualTLLInterface.MyLicense Is Nothing Then
                btnDeleteLocal.Enabled = False
            End If
            AsyncActivateHWID()

        Else
            'Pasive - Offline activation
            SwitchToOffline()
            If ActualTLLInterface.MyLicense Is Nothing Then
                btnDeleteLocal.Enabled = False
            End If
        End If
    End Sub
    Private Function IsActivationServerEnabled() As Boolean
        If ActualTLLInterface.InitChunk.APIURL <> "" And ActualTLLInterface.InitChunk.APIURL <> "https://tlldemo.example/" Then
            Return True
        End If
        Return False
    End Function
    Private Sub SwitchToOffline()
        ' Offline input is a whole license text or file path, so the serial box becomes a
        ' scrolling multi-line field.
        txtSerial.Multiline = True
        txtSerial.ScrollBars = ScrollBars.Vertical
        ' The form only grows when the email group is not already shown, because hiding that group
        ' below frees space of its own.
        If Not gpbEmail.Visible Then
            Me.Height = Me.Height + 65
        End If
        gpbSerial.Height += 65
        isOnline = False
        gpbEmail.Visible = False
        lblLicenseFromFile.Visible = True
        lblLicenseFromFile.Top = gpbSerial.Top + gpbSerial.Height + 2
        ' The prefix from item 1 is what lblProgress_DoubleClick looks for before copying the
        ' hardware ID.
        lblProgress.Text = Translations.Item(1) & ActualTLLInterface.GetActualHardwareID()
        gpbSerial.Text = Translations.Item(19)
        btnOffline.Visible = False
        btnAutoActivate.Visible = False
        btnMigrate.Visible = False
    End Sub
    Private Sub AsyncActivateHWID()
        If Not DisableAutoActivation Then
            lblProgress.Text = Translations.Item(3)
            btnOK.Enabled = False
            btnCancel.Enabled = False
            gpbSerial.Visible = False
            FlowLayoutPanel1.Enabled = False
            Me.UseWaitCursor = True
            ' The apartment state is set before Start, the only point where TrySetApartmentState
            ' can succeed.
            Dim th As System.Threading.Thread = New Thread(AddressOf ActivateHWID)
            th.TrySetApartmentState(ApartmentState.STA)
            th.Start()
            lstThreads.Add(th)
        Else
            lblProgress.Text = Translations.Item(6)
            gpbSerial.Visible = True
            btnOK.Enabled = True
            btnCancel.Enabled = True
        End If
    End Sub
    Private Sub ActivateHWID()
        ' Runs on the worker thread; "OK" is the only result treated as success, and any other
        ' string reveals the serial entry.
        Dim res As String = ActualTLLInterface.ActivateHWID()
        If res = "OK" Then
            ShowCompletedForm(Translations.Item(4), False)
        Else
            lblProgress.Text = Translations.Item(6)
            gpbSerial.Visible = True
            btnOK.Enabled = True
            btnCancel.Enabled = True
        End If
        ' These run after either branch. A success does not set MyDR here, so closing afterwards
        ' reports whatever MyDR already held.
        Me.UseWaitCursor = False
        btnOK.Enabled = True
        FlowLayoutPanel1.Enabled = True
        gpbSerial.Focus()
        ' Focus is marshalled through Invoke when called from the worker thread; the
        ' Boolean-returning Focus binds to the Sub delegate through relaxed delegate conversion.
        If Me.InvokeRequired Then
            Dim d As New MethodInvoker(AddressOf txtSerial.Focus)
            Me.Invoke(d)
        Else
            Me.txtSerial.Focus()
        End If
    End Sub
    Private Sub AsyncActivateSerial()
        ' An empty serial starts no thread and only returns focus to the box.
        If txtSerial.Text = "" Then
            txtSerial.Focus()
        Else
            btnOK.Enabled = False
            btnCancel.Enabled = False
            Me.UseWaitCursor = True
            lblProgress.Text = Translations.Item(7)
            FlowLayoutPanel1.Enabled = False
            Dim th As System.Threading.Thread = New Thread(AddressOf ActivateSerial)
            th.TrySetApartmentState(ApartmentState.STA)
            th.Start()
            lstThreads.Add(th)
        End If
    End Sub
    Private Sub ActivateSerial()
        Dim res As String
        ' The loop repeats only when the server answers "BULKOK", re-sending the same serial and
        ' email; every other branch leaves with Exit Do.
        Do
            res = ActualTLLInterface.ActivateSerial(txtSerial.Text, "", "", txtEmail.Text)
            If res = "OK" Then
                ShowCompletedForm()
                MyDR = Windows.Forms.DialogResult.OK
                Exit Do
            ElseIf res.StartsWith("error|") Then
                If MessageBox.Show(Me, Translations.Item(9), Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = Windows.Forms.DialogResult.Yes Then
                    OpenOfflineActivationForm()
                    If Me.InvokeRequired Then
                        Dim d As New MethodInvoker(AddressOf SwitchToOffline)
                        Me.Invoke(d)
                    Else
                        Me.SwitchToOffline()
                    End If
                End If
                Exit Do
            ElseIf res = "You must enter valid e-mail to activate your license." Then
                'Email needed
                If Me.InvokeRequired Then
                    Dim d As New MethodInvoker(AddressOf ShowEmailField)
                    Me.Invoke(d)
                Else
                    Me.ShowEmailField()
                End If
                Exit Do
            ElseIf res <> "BULKOK" Then
                ShowCompletedForm(res, True)
                Exit Do
            End If
        Loop While 1 = 1
        ' Re-enables the controls after every exit. btnOK stays hidden after a completion because
        ' ShowCompletedForm sets Visible, not Enabled.
        btnOK.Enabled = True
        btnCancel.Enabled = True
        gpbSerial.Enabled = True
        FlowLayoutPanel1.Enabled = True
        Me.UseWaitCursor = False
    End Sub
    Private Sub ShowEmailField()
        ' If the email group is already visible, the entered address was rejected, so only the
        ' warning is repeated and the layout stays unchanged.
        If gpbEmail.Visible Then
            lblProgress.Text = Translations.Item(10)
            MessageBox.Show(Me, Translations.Item(10), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            ' Grows the form by the group's height plus a 10-pixel margin before revealing it.
            Me.Height = Me.Height + gpbEmail.Height + 10
            gpbEmail.Visible = True
            MessageBox.Show(Me, Translations.Item(10), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtEmail.Focus()
            lblProgress.Text = Translations.Item(10)
        End If
    End Sub
    Private Sub btnBuyNow_Click(sender As Object, e As EventArgs) Handles btnBuyNow.Click
        Process.Start(BuyNowURL)
    End Sub
    Private Sub LoadLicenseFromFile()
        Dim ofd As New OpenFileDialog
        ' Item 11 supplies the filter description, paired with a match-everything pattern.
        ofd.Filter = Translations.Item(11) & "|*.*"
        If ofd.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' Only the chosen path goes into txtSerial; ActivateOffline later passes that text to
            ' Register.
            txtSerial.Text = ofd.FileName
        End If
    End Sub
    Private Sub lblLicenseFromFile_Click(sender As Object, e As EventArgs) Handles lblLicenseFromFile.Click
        LoadLicenseFromFile()
    End Sub
    Private Sub lblProgress_DoubleClick(sender As Object, e As EventArgs) Handles lblProgress.DoubleClick
        ' Copies the hardware ID only while the label shows the item 1 prefix set by
        ' SwitchToOffline.
        If lblProgress.Text.Contains(Translations.Item(1)) Then
            Clipboard.SetText(ActualTLLInterface.GetActualHardwareID())
        End If
    End Sub

    Private Sub AsyncActivateOffline()
        If txtSerial.Text = "" Then
            txtSerial.Focus()
        Else
            btnOK.Enabled = False
            btnCancel.Enabled = False
            Me.UseWaitCursor = True
            lblProgress.Text = Translations.Item(12)
            FlowLayoutPanel1.Enabled = False
            Dim th As System.Threading.Thread = New Thread(AddressOf ActivateOffline)
            th.TrySetApartmentState(ApartmentState.STA)
            th.Start()
            lstThreads.Add(th)
        End If
    End Sub
    Private Sub ActivateOffline()
        ' Same flow as ActivateSerial without retries: "OK" sets MyDR, and anything else is shown
        ' as a red message.
        Dim res As String = ActualTLLInterface.Register(txtSerial.Text)
        If res = "OK" Then
            ShowCompletedForm()
            MyDR = Windows.Forms.DialogResult.OK
        Else
            ShowCompletedForm(res, True)
        End If
        btnOK.Enabled = True
        btnCancel.Enabled = True
        gpbSerial.Enabled = True
        Me.UseWaitCursor = False
        FlowLayoutPanel1.Enabled = True
    End Sub
    ''' <summary>
    ''' Shrinks the form by the panel's height and moves the listed controls down by the same
    ''' amount. For example, with a panel height of 80 and a form height of 300, the form becomes
    ''' 220 and a Top of 200 becomes 280. ShowMore reverses exactly this.
    ''' </summary>
    Private Sub ShowLess()
        Me.Height = Me.Height - FlowLayoutPanel1.Height
        btnBuyNow.Top += FlowLayoutPanel1.Height
        TableLayoutPanel1.Top += FlowLayoutPanel1.Height
        lblLicenseFromFile.Top += FlowLayoutPanel1.Height
        gpbEmail.Top += FlowLayoutPanel1.Height
        pbMore.Top += FlowLayoutPanel1.Height
        FlowLayoutPanel1.Visible = False
        pbMore.BorderStyle = BorderStyle.FixedSingle
    End Sub
    Private Sub ShowMore()
        Me.Height = Me.Height + FlowLayoutPanel1.Height
        btnBuyNow.Top -= FlowLayoutPanel1.Height
        TableLayoutPanel1.Top -= FlowLayoutPanel1.Height
        lblLicenseFromFile.Top -= FlowLayoutPanel1.Height
        gpbEmail.Top -= FlowLayoutPanel1.Height
        pbMore.Top -= FlowLayoutPanel1.Height
        FlowLayoutPanel1.Visible = True
        pbMore.BorderStyle = BorderStyle.Fixed3D

    End Sub
    Private Sub btnOffline_Click(sender As Object, e As EventArgs) Handles btnOffline.Click
        btnOfflineForm.Visible = True
        SwitchToOffline()
    End Sub
    Private Sub btnMigrate_Click(sender As Object, e As EventArgs) Handles btnMigrate.Click
        AsyncDeactivateLicense()
    End Sub
    Private Sub AsyncDeactivateLicense()
        Me.UseWaitCursor = True
        FlowLayoutPanel1.Enabled = False
        Dim th As System.Threading.Thread = New Thread(AddressOf DeactivateLicense)
        th.TrySetApartmentState(ApartmentState.STA)
        th.Start()
        lstThreads.Add(th)
    End Sub
    Private Sub DeactivateLicense()
        Dim res As String = ActualTLLInterface.DeactivateLicense()
        If res = "OK" Then
            ShowCompletedForm(Translations.Item(26), False)
        Else
            ' The server's "error|" prefix is stripped so only the message text is shown.
            ShowCompletedForm(res.Replace("error|", ""), True)
        End If
        Me.UseWaitCursor = False
        FlowLayoutPanel1.Enabled = True
    End Sub
    Private Sub btnAutoActivate_Click(sender As Object, e As EventArgs) Handles btnAutoActivate.Click
        AsyncActivateHWID()
    End Sub
    Private Sub btnDeleteLocal_Click(sender As Object, e As EventArgs) Handles btnDeleteLocal.Click
        ' Runs synchronously on the UI thread, unlike the other license operations.
        ActualTLLInterface.DeleteLicenseInRegistry()
        ShowCompletedForm(Translations.Item(27), False)
    End Sub
    Private Sub btnCopyHWID_Click(sender As Object, e As EventArgs) Handles btnCopyHWID.Click
        Clipboard.SetText(ActualTLLInterface.GetActualHardwareID())
        MessageBox.Show(Me, Translations.Item(28), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub txtEmail_TextChanged(sender As Object, e As EventArgs) Handles txtEmail.TextChanged
        ' Setting trimmed text raises TextChanged once more, which then finds nothing to trim, so
        ' spaces at either end are removed as they are typed.
        txtEmail.Text = txtEmail.Text.Trim
    End Sub

    Private Sub txtSerial_TextChanged(sender As Object, e As EventArgs) Handles txtSerial.TextChanged
        txtSerial.Text = txtSerial.Text.Trim
    End Sub

    Private Sub ShowCompletedForm(Optional Message As String = "", Optional ByRef isError As Boolean = False)
        ' An empty message falls back to the generic item 8 text.
        If Message <> "" Then
            lblProgress.Text = Message
        Else
            lblProgress.Text = Translations.Item(8)
        End If
        If isError Then
            lblProgress.ForeColor = Color.Red
        Else
            lblProgress.ForeColor = Color.Black

        End If
        ' ShowActivatedForm aligns TableLayoutPanel1 with the panel's top, so here it is lifted by
        ' its own height to clear the folded panel.
        If TableLayoutPanel1.Top = FlowLayoutPanel1.Top Then
            TableLayoutPanel1.Top -= TableLayoutPanel1.Height
        End If
        ' The label grows by the serial group's height to take the space that group leaves when
        ' hidden.
        lblProgress.Height += gpbSerial.Height
        btnCancel.Text = Translations.Item(5)
        btnCancel.Enabled = True
        If FlowLayoutPanel1.Visible Then ShowLess()
        pbMore.Visible = False
        btnOK.Visible = False
        btnBuyNow.Visible = False
        gpbSerial.Visible = False
        gpbEmail.Visible = False
        lblLicenseFromFile.Visible = False
    End Sub
    Private Sub ShowActivatedForm()
        lblProgress.Text = Translations.Item(30) & " " & ActualTLLInterface.MyLicense.OwnerName
        btnCancel.Text = Translations.Item(5) 'close
        ' The management panel is unfolded because here it holds the remaining actions; only
        ' btnDeleteLocal and, with a server, btnMigrate stay visible.
        If Not FlowLayoutPanel1.Visible Then ShowMore()
        pbMore.Visible = False
        btnOK.Visible = False
        btnBuyNow.Visible = False
        gpbSerial.Visible = False
        gpbEmail.Visible = False
        lblLicenseFromFile.Visible = False
        btnOffline.Visible = False
        btnAutoActivate.Visible = False
        btnCopyHWID.Visible = False
        btnOfflineForm.Visible = False
        btnMigrate.Visible = IsActivationServerEnabled()

        TableLayoutPanel1.Top = FlowLayoutPanel1.Top

        ' Sizes the panel for two buttons of btnDeleteLocal's width plus a 15-pixel gap.
        FlowLayoutPanel1.Width = btnDeleteLocal.Width * 2 + 15
    End Sub
    Private Sub pbMore_Click(sender As Object, e As EventArgs) Handles pbMore.Click
        If FlowLayoutPanel1.Visible Then
            ShowLess()
        Else
            ShowMore()
        End If
    End Sub
    Private Sub frmRegister_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        txtSerial.Focus()
    End Sub

    Private Sub btnOfflineForm_Click(sender As Object, e As EventArgs) Handles btnOfflineForm.Click
        OpenOfflineActivationForm()
    End Sub
    Private Sub OpenOfflineActivationForm()
        Dim url As String = ActualTLLInterface.InitChunk.APIURL
        ' Ensures exactly one slash before the suffix, so a URL ending in ".../api" or ".../api/"
        ' both become ".../api/offlineactivation/".
        If Not url.EndsWith("/") Then url &= "/"
        url &= "offlineactivation/"
        Dim frmOff As New frmOfflineActivationHelp
        With frmOff
            .Owner = Me
            .txtASURL.Text = url
            .txtHWID.Text = ActualTLLInterface.GetActualHardwareID()
            .Text = Translations.Item(31)
            .lblHWID.Text = Translations.Item(32)
            .lblOfflineServer.Text = Translations.Item(33)
            .lblVisitServer.Text = Translations.Item(34)
            .lblCopyFile.Text = Translations.Item(35)
            .Cancel_Button.Text = Translations.Item(5)
            ' Modal with this form as owner; it can also be reached from the ActivateSerial worker
            ' thread.
            .ShowDialog()
        End With
    End Sub
End Class
