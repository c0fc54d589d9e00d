' A Windows Forms window that drives the terminal control tc: the toolbar opens a login dialog and
' connects, optionally through a proxy, and later disconnects, saves a screen capture or records
' session output to a file. Terminal preferences are read from stored properties on load and
' written back on close, together with the login settings. _connected tracks the session and is
' cleared by Disconnect and by the StateChanged handler; OnClosing waits on it after asking to
' disconnect. A licensing failure in the constructor sets _exception, which makes OnLoad close the
' form and OnClosing skip saving.
Imports ComponentPro.Net
Imports ComponentPro.Net.Terminal
Imports System.IO
Imports DevComponents.DotNetBar.Metro
Imports ComponentPro.Licensing.Telnet
Imports vsTelnetClient.TelnetSamples

Public Class MainForm
    Private _loginSettings As LoginInfo
    ''' <summary>
    ''' Set only in the constructor, when InitializeComponent throws a license exception.
    ''' </summary>
    Private ReadOnly _exception As Boolean

    ''' <summary>
    ''' True only between a successful tc.Connect and the next Disconnect or Disconnected state
    ''' change.
    ''' </summary>
    Private _connected As Boolean

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        Try
            InitializeComponent()
        Catch lex As UltimateLicenseException
            MessageBox.Show(lex.Message, "Error")
            ' InitializeComponent did not finish, so the form closes in OnLoad and no settings are
            ' saved in OnClosing.
            _exception = True
        End Try
    End Sub

    Private Sub tc_StateChanged(ByVal sender As Object, ByVal e As ComponentPro.Net.Terminal.ShellSessionStateChangedEventArgs) Handles tc.StateChanged
        Trace.WriteLine(String.Format("Changed from {0} to {1}", e.OldState.ToString(), e.State.ToString()))
        ' Only the change to Disconnected is acted on; other changes are just traced. Clearing
        ' _connected here also ends the wait loop in OnClosing.
        If e.State = ShellSessionState.Disconnected Then
            tc.Screen.WriteLine()
            tc.Screen.Write("Session has been closed.")
            EnableDialog(True)
            EnableLogin(False)
            SetStatus("Not Connected")
            _connected = False
        End If
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' MyBase.OnLoad raises the Load event, so MainForm_Load runs before the check below.
        MyBase.OnLoad(e)

        If _exception Then
            Me.Close()
            Return
        End If
        _loginSettings = LoginInfo.LoadConfig()
        LoadConfig()
    End Sub

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        If Not (_exception) Then
            ' The logout button is visible only after EnableLogin(True), which marks an open
            ' session.
            If tsbLogout.Visible = True Then
                Disconnect()

                ' Pumps messages every 50 ms until _connected is false, so pending events such as
                ' StateChanged can run while the form waits.
                While _connected
                    Threading.Thread.Sleep(50)
                    Application.DoEvents()
                End While
            End If
            _loginSettings.SaveConfig()
            SaveConfig()
        End If

        MyBase.OnClosing(e)
    End Sub

    Private Sub Connect()
        Try
            ' Clears the control's state before each new connection attempt.
            tc.Reset()

            'change connection indicator to busy
            _connected = False

            ' A fresh proxy is assigned on every attempt but filled in only when both a server
            ' name and a positive port are set; otherwise it stays empty.
            Dim proxy As New WebProxyEx()
            Me.tc.Proxy = proxy
            If _loginSettings.ProxyServer.Length > 0 AndAlso _
                _loginSettings.ProxyPort > 0 Then
                proxy.Server = _loginSettings.ProxyServer
                proxy.Port = _loginSettings.ProxyPort
                proxy.UserName = _loginSettings.ProxyUser
                proxy.Password = _loginSettings.ProxyPassword
                proxy.Domain = _loginSettings.ProxyDomain
                proxy.ProxyType = _loginSettings.ProxyType
                proxy.AuthenticationMethod = _loginSettings.ProxyMethod
            End If
            'connect to remote server
            EnableDialog(False)
            ' Trim affects only the status text; ServerName below gets the value as stored.
            SetStatus(String.Format("Connecting to {0}:{1}", Trim(_loginSettings.Server), _loginSettings.Port))
            tc.ServerName = _loginSettings.Server
            tc.ServerPort = _loginSettings.Port
            ' The success steps below run only if Connect returns without throwing.
            tc.Connect()
            'change connection indicator to ok
            _connected = True
            SetStatus("Ready")
            EnableDialog(True)
            EnableLogin(True)
        Catch ex As Exception
            ' On any failure the error is shown, the toolbar is re-enabled and Disconnect resets
            ' the status, the recording and the login buttons.
            Util.ShowError(ex)
            EnableDialog(True)
            Disconnect()
        End Try
    End Sub

    Private Sub Disconnect()
        tc.Disconnect()
        'change connection indicator to disconnected
        SetStatus("Not Connected")
        _connected = False

        ' Recording stops along with the session.
        StopRecorder()

        EnableLogin(False)
    End Sub

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Text = My.Application.Info.ProductName
        _loginSettings = LoginInfo.LoadConfig()
        LoadConfig()
    End Sub

    ''' <summary>
    ''' Enums are stored as integers and the encoding by WebName, so LoadConfig can restore each
    ''' with the same key.
    ''' </summary>
    Sub SaveConfig()
        Util.SaveProperty("Timeout", tc.Timeout)
        Util.SaveProperty("TerminalName", tc.TerminalName)
        Util.SaveProperty("NewLineType", CInt(tc.NewLineType))
        Util.SaveProperty("CursorKeys", CInt(tc.CursorKeys))
        Util.SaveProperty("KeysMode", CInt(tc.KeysMode))
        Util.SaveProperty("HEKeysMode", CInt(tc.HomeAndEndKeys))
        Util.SaveProperty("BackspaceKey", CInt(tc.BackspaceKey))
        Util.SaveProperty("Encoding", tc.Encoding.WebName)
        Util.SaveProperty("CharWrapMode", tc.AutoWrap)
        Util.SaveProperty("LocalEcho", tc.LocalEcho)
        Util.SaveProperty("CursorColor", tc.NormalCursorColorIndex)
        Util.SaveProperty("BackColor", tc.BackColorIndex)
        Util.SaveProperty("ForeColor", tc.ForeColorIndex)
        Util.SaveProperty("Cursor", CInt(tc.CursorStyles))
        Util.SaveProperty("AllowCopying", tc.AllowCopyingToClipboard)
        Util.SaveProperty("AllowPasting", tc.AllowPastingFromClipboard)
    End Sub

    ''' <summary>
    ''' Each setting falls back to the default given here when nothing is stored under its key.
    ''' </summary>
    Sub LoadConfig()
        tc.Timeout = Util.GetIntProperty("Timeout", 30000)
        tc.TerminalName = CStr(Util.GetProperty("TerminalName", "tterm"))
        tc.NewLineType = Util.GetIntProperty("NewLineType", CInt(TerminalNewLineType.Carriage))
        tc.CursorKeys = Util.GetIntProperty("CursorKeys", CInt(TerminalCursorKeys.All))
        tc.KeysMode = Util.GetIntProperty("KeysMode", CInt(TerminalKeysMode.Normal))
        tc.HomeAndEndKeys = Util.GetIntProperty("HEKeysMode", CInt(TerminalHomeAndEndKeys.Normal))
        tc.BackspaceKey = Util.GetIntProperty("BackspaceKey", CInt(TerminalBackspaceKey.Backspace))
        tc.Encoding = System.Text.Encoding.GetEncoding(CStr(Util.GetProperty("Encoding", "iso-8859-1")))
        ' Booleans are stored as text and match only the exact string "True"; a stored "False" or
        ' any other text gives False, and a missing key takes the default.
        tc.AutoWrap = CStr(Util.GetProperty("CharWrapMode", "True")) = "True"
        tc.LocalEcho = CStr(Util.GetProperty("LocalEcho", "False")) = "True"
        tc.NormalCursorColorIndex = Util.GetIntProperty("CursorColor", CInt(TerminalDefaultColor.Default))
        tc.BackColorIndex = Util.GetIntProperty("BackColor", CInt(TerminalDefaultColor.Black))
        tc.ForeColorIndex = Util.GetIntProperty("ForeColor", CInt(TerminalDefaultColor.White))
        tc.CursorStyles = Util.GetIntProperty("Cursor", CInt(TerminalCursorStyles.Normal))
        tc.AllowCopyingToClipboard = CStr(Util.GetProperty("AllowCopying", "True")) = "True"
        tc.AllowPastingFromClipboard = CStr(Util.GetProperty("AllowPasting", "True")) = "True"
    End Sub

    Private Sub EnableDialog(ByVal enable As Boolean)
        Me.toolbar.Enabled = enable
        Util.EnableCloseButton(Me, enable)
    End Sub

    Private Sub EnableLogin(ByVal enable As Boolean)
        ' Login and logout are never visible together; capture and recording are usable only while
        ' logged in.
        Me.tsbLogin.Visible = Not enable
        Me.tsbLogout.Visible = enable
        Me.tsbCapture.Enabled = enable
        Me.tsbStart.Enabled = enable
        Me.toolbar.Refresh()
    End Sub

    Private Sub SetStatus(ByVal str As String)
        Me.toolStripStatusLabel.Text = str
    End Sub

    Private Sub tsbLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbLogin.Click
        ' Connect reads the server, port and proxy from the same settings object passed to this
        ' dialog.
        Dim frmLogin = New Login(_loginSettings)
        If frmLogin.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
            Exit Sub
        End If
        Connect()
        Me.toolbar.Refresh()
    End Sub

    Private Sub tsbLogout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbLogout.Click
        Disconnect()

    End Sub

    Private Sub tsbSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbSettings.Click
        ' The dialog receives the terminal control itself rather than a copy of its settings.
        Dim frmConfig = New Config(tc)
        frmConfig.ShowDialog()
    End Sub

    Private Sub tsbCapture_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbCapture.Click
        If saveScreenDialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        Dim format As TerminalCaptureFileFormat
        Dim parts(), fileName, filters(), filter As String

        filters = saveScreenDialog.Filter.Split("|"c)
        ' The Filter string alternates description and pattern, and FilterIndex starts at 1, so
        ' pattern n sits at 2n-1. With "Bitmap|*.bmp|GIF|*.gif" and index 2, element 3 gives
        ' "*.gif".
        filter = filters(2 * saveScreenDialog.FilterIndex - 1)
        parts = filter.Split(";"c)
        ' For a group such as "*.jpeg;*.jpg" only the first pattern, lowercased, picks the format.
        fileName = parts(0).ToLower()

        If fileName = "*.bmp" Then
            format = TerminalCaptureFileFormat.BMP
        ElseIf fileName = "*.gif" Then
            format = TerminalCaptureFileFormat.GIF
        ElseIf fileName = "*.html" OrElse _
            fileName = "*.htm" Then
            format = TerminalCaptureFileFormat.HTML
        ElseIf fileName = "*.jpeg" OrElse _
            fileName = "*.jpg" Then
            format = TerminalCaptureFileFormat.JPEG
        ElseIf fileName = "*.png" Then
            format = TerminalCaptureFileFormat.PNG
        ElseIf fileName = "*.tiff" OrElse _
            fileName = "*.tif" Then
            format = TerminalCaptureFileFormat.TIFF
        ElseIf fileName = "*.ansi" OrElse _
            fileName = "*.ans" Then
            format = TerminalCaptureFileFormat.ANSI
        Else
            ' A pattern that matches none of the cases above is passed on as Unknown.
            format = TerminalCaptureFileFormat.Unknown
        End If
        tc.Save(saveScreenDialog.FileName, format)
    End Sub

    Private Sub tsbStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbStart.Click
        If saveAniDialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        Dim fileName As String

        fileName = saveAniDialog.FileName

        Try
            ' AppendText adds to an existing file instead of replacing it.
            tc.StartRecording(File.AppendText(fileName))

        Catch ex As Exception
            MessageBox.Show(String.Format("Exception occurred: {0}", ex))
            Exit Sub
        End Try
        ' Start and Stop switch only after recording has begun; on error the Start button stays.
        tsbStart.Visible = False
        tsbStop.Visible = True
    End Sub

    Private Sub StopRecorder()
        tc.StopRecording(True)
    End Sub

    Private Sub tsbStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbStop.Click
        StopRecorder()
        tsbStart.Visible = True
        tsbStop.Visible = False
    End Sub

    Private Sub tc_RemoteScreenResize(ByVal sender As Object, ByVal e As ComponentPro.Net.Terminal.RemoteResizeEventArgs) _
        Handles tc.RemoteResize
        ' The form is first sized so its client area fits the remote column and row counts, then
        ' the terminal grid is set to them.
        Me.ClientSize = tc.GetSize(e.Columns, e.Rows)
        tc.SetSize(e.Columns, e.Rows)

    End Sub

End Class
