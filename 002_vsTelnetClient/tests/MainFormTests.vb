' UI tests that drive MainForm the way a user would. Local TelnetServer instances act as the
' remote host or as the proxy. Each test queues dialog actions with Answer before the Click that
' opens the dialog, because Answer's timer handles the modal dialog while the click is still
' running. WaitFor pumps messages until the terminal screen, the toolbar or a server reaches the
' expected state.
Imports ComponentPro.Net.Terminal
Imports vsTelnetClient.TelnetSamples

Public Class MainFormTests
    ''' <summary>
    ''' The escape character, used to build the control sequences the test server sends.
    ''' </summary>
    Private Const Esc As String = ChrW(27)

    Shared Sub New()
        ' The code pages come as Program.Main adds them; test.runsettings gives the saved settings a home of their own.
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
        ' Clears saved settings once before any test runs, so each start begins from defaults;
        ' False suppresses the error when the key is absent.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\LANVITRO\TelnetClient", False)
    End Sub

    Private Shared Function Start() As MainForm
        Dim form As New MainForm()
        form.Show()
        ' Lets the form's load and first layout finish before a test inspects it.
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>
    ''' Gets an action that fills in the Login dialog and clicks OK.
    ''' </summary>
    Private Shared Function LogIn(ByVal server As String, ByVal port As Integer, Optional ByVal proxyPort As Integer = 0) As Action(Of Form)
        ' A proxy port of 0 means a direct login: combo index 0 and an empty proxy server. Any
        ' other port selects index 3 and the local proxy. The port text is filled in either way,
        ' so Login's integer check passes.
        Return Sub(dialog)
                   Dim form As Login = DirectCast(dialog, Login)
                   form.txtServer.Text = server
                   form.txtPort.Text = port.ToString()
                   form.cbxProxyType.SelectedIndex = If(proxyPort = 0, 0, 3)
                   form.txtProxyServer.Text = If(proxyPort = 0, "", "127.0.0.1")
                   form.txtProxyPort.Text = proxyPort.ToString()
                   form.btnOK.PerformClick()
               End Sub
    End Function

    ''' <summary>
    ''' Returns as soon as Connect is clicked; callers wait on tsbLogout or the screen text to know
    ''' the session is up.
    ''' </summary>
    Private Shared Function Connect(ByVal server As TelnetServer) As MainForm
        Dim form As MainForm = Start()
        Answer(LogIn("127.0.0.1", server.Port))
        Click(form, "Connect")
        Return form
    End Function

    ''' <summary>
    ''' Shows a page of the Settings dialog.
    ''' </summary>
    Private Shared Sub ShowPage(ByVal dialog As Form, ByVal index As Integer)
        ' The first TreeView in the dialog; its pages hang under the first root node. Index 0
        ' holds the terminal name, encoding and timeout, and index 1 holds the appearance fields.
        Dim tree As TreeView = Find(Of TreeView)(dialog, Function(t) True)
        tree.SelectedNode = tree.Nodes(0).Nodes(index)
    End Sub

    Private Shared Function Named(Of T As Control)(ByVal dialog As Form, ByVal name As String) As T
        Return Find(Of T)(dialog, Function(c) c.Name = name)
    End Function

    <Fact>
    Public Sub StartShowsTheToolbarTheTerminalAndTheSavedSettings()
        ' Saved before the form exists, so the assertions show that the form loads them when it is
        ' created.
        Util.SaveProperty("TerminalName", "vt220")
        Util.SaveProperty("ForeColor", 2)
        Using form As MainForm = Start()
            ' Only visible buttons count, in toolbar order; the buttons that need a session stay
            ' hidden until one starts.
            Assert.Equal({"Connect", "Settings", "Start", "Stop", "Capture"}, form.toolbar.Controls.Cast(Of Control)().Where(Function(c) c.Visible).Select(Function(c) c.Text))
            Assert.True(form.tc.Visible)
            Assert.Equal("vt220", form.tc.TerminalName)
            Assert.Equal(2, form.tc.ForeColorIndex)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectLogsInDirectlyOrThroughAProxy()
        Using server As New TelnetServer(), proxy As New TelnetServer(), form As MainForm = Start()
            ' Closing the Login dialog without OK must not start a connection.
            Answer(Sub(dialog) dialog.Close())
            Click(form, "Connect")
            Assert.Equal(ShellSessionState.Disconnected, form.tc.State)

            ' A host name of only a space is rejected. Note records the error box, and afterwards
            ' the toolbar is usable again with Connect still shown.
            Answer(LogIn(" ", 23), Note)
            Click(form, "Connect")
            Assert.Contains("An error occurred: Hostname cannot be empty.", Messages)
            Assert.True(form.toolbar.Enabled AndAlso form.tsbLogin.Visible)

            Answer(LogIn("127.0.0.1", server.Port))
            Click(form, "Connect")
            server.Send("welcome")
            WaitFor(Function() form.tc.Screen.ToString().StartsWith("welcome"))
            Assert.Equal("Ready", form.toolStripStatusLabel.Text)
            Assert.True(form.tsbLogout.Visible AndAlso form.tsbCapture.Enabled AndAlso form.tsbStart.Enabled)
            Click(form, "Logout")

            ' Nothing listens on 2323. The only connection goes to the proxy server, which answers
            ' the CONNECT request, and text it sends then appears as if it came from the target.
            Answer(LogIn("127.0.0.1", 2323, proxy.Port))
            Click(form, "Connect")
            WaitFor(Function() proxy.Received.StartsWith("CONNECT 127.0.0.1:2323 HTTP/1.1"))
            proxy.Send("through the proxy")
            WaitFor(Function() form.tc.Screen.ToString().StartsWith("through the proxy"))
        End Using
    End Sub

    <Fact>
    Public Sub LogoutAndTheServerEndingCloseTheSession()
        Using server As New TelnetServer(), ending As New TelnetServer()
            ' The same checks run for the two ways a session ends: the user clicks Logout on the
            ' first server, and the second server drops the connection by being disposed.
            For Each current As TelnetServer In {server, ending}
                Using form As MainForm = Connect(current)
                    WaitFor(Function() form.tsbLogout.Visible)
                    If current Is server Then Click(form, "Logout") Else current.Dispose()
                    WaitFor(Function() form.tc.Screen.ToString().Contains("Session has been closed."))
                    Assert.Equal("Not Connected", form.toolStripStatusLabel.Text)
                    Assert.True(form.tsbLogin.Visible AndAlso Not form.tsbLogout.Visible)
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TypedKeysReachTheServerAtOnceAndLogoutReturnsAtOnce()
        Using server As New TelnetServer(), form As MainForm = Connect(server)
            WaitFor(Function() form.tsbLogout.Visible)
            ' OnKeyPress is protected, so reflection calls it on the terminal as though a key were
            ' typed, without needing focus.
            Dim press As Reflection.MethodInfo = GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Dim watch As Stopwatch
            For Each key As Char In "typed"
                watch = Stopwatch.StartNew()
                press.Invoke(form.tc, {New KeyPressEventArgs(key)})
                WaitFor(Function() server.Received.EndsWith(key))
                ' Before the next key, as a user types.
                Assert.InRange(watch.ElapsedMilliseconds, 0, 200)
            Next
            watch = Stopwatch.StartNew()
            Click(form, "Logout")
            Assert.InRange(watch.ElapsedMilliseconds, 0, 1000)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsShowApplyResetAndCancel()
        Using form As MainForm = Start()
            form.tc.TerminalName = "before"
            Dim shown As New List(Of Object)
            Answer(Sub(dialog)
                       ShowPage(dialog, 0)
                       shown.Add(Named(Of TextBox)(dialog, "txtTerminalName").Text)
                       Named(Of TextBox)(dialog, "txtTerminalName").Text = "after"
                       ' The assertion below expects index 18 of the encoding list to be utf-8.
                       Named(Of ComboBox)(dialog, "cbxEncoding").SelectedIndex = 18
                       ShowPage(dialog, 1)
                       Named(Of ComboBox)(dialog, "cbxForeColor").SelectedIndex = 2
                       Named(Of CheckBox)(dialog, "chkAllowPasting").Checked = False
                       Named(Of Button)(dialog, "btnOK").PerformClick()
                   End Sub)
            Click(form, "Settings")
            Assert.Equal({"after", "utf-8", 2, False}, {form.tc.TerminalName, form.tc.Encoding.WebName, form.tc.ForeColorIndex, form.tc.AllowPastingFromClipboard})

            ' The second visit records the kept encoding index, then resets both pages and
            ' cancels. The expected list is the old name, 18, the reset colour 7, the reset paste
            ' option True and the reset name "tterm". The terminal name stays "after" because
            ' Cancel discards the changes.
            Answer(Sub(dialog)
                       ShowPage(dialog, 0)
                       shown.Add(Named(Of ComboBox)(dialog, "cbxEncoding").SelectedIndex)
                       ShowPage(dialog, 1)
                       Named(Of Button)(dialog, "btnReset").PerformClick()
                       shown.Add(Named(Of ComboBox)(dialog, "cbxForeColor").SelectedIndex)
                       shown.Add(Named(Of CheckBox)(dialog, "chkAllowPasting").Checked)
                       ShowPage(dialog, 0)
                       Named(Of Button)(dialog, "btnReset").PerformClick()
                       shown.Add(Named(Of TextBox)(dialog, "txtTerminalName").Text)
                       Named(Of Button)(dialog, "btnCancel").PerformClick()
                   End Sub)
            Click(form, "Settings")
            Assert.Equal({"before", 18, 7, True, "tterm"}, shown)
            Assert.Equal("after", form.tc.TerminalName)

            ' "0" fails the minimum-value check and "abc" fails to parse; each produces its own
            ' message, which Note collects.
            For Each timeout As String In {"0", "abc"}
                Answer(Sub(dialog)
                           ShowPage(dialog, 0)
                           Named(Of TextBox)(dialog, "txtTimeout").Text = timeout
                           Named(Of Button)(dialog, "btnOK").PerformClick()
                       End Sub, Note)
                Click(form, "Settings")
            Next
            Assert.Contains("Invalid timeout, it must be greater than or equal to 1", Messages)
            Assert.Contains(Messages, Function(m) m.StartsWith("Invalid Timeout. An error occurred:"))
        End Using
    End Sub

    <Fact>
    Public Sub CaptureAndRecordingWriteTheChosenFiles()
        ' A fresh folder for each run, so files from earlier runs cannot satisfy the checks.
        Dim folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Using server As New TelnetServer(), form As MainForm = Connect(server)
            Answer(SaveAs(folder & "/screen.bmp"))
            Click(form, "Capture")
            Using image As Image = Image.FromFile(folder & "/screen.bmp")
                ' Checks the saved file's actual format, not just its extension.
                Assert.Equal(Imaging.ImageFormat.Bmp.Guid, image.RawFormat.Guid)
            End Using

            Answer(SaveAs(folder & "/session.ans"))
            Click(form, "Start")
            ' The recording keeps the raw bytes received, escape sequences included, while the
            ' screen shows only the text.
            server.Send(Esc & "[1mrecorded" & Esc & "[0m")
            WaitFor(Function() form.tc.Screen.ToString().StartsWith("recorded"))
            Click(form, "Stop")
            Assert.Equal(Esc & "[1mrecorded" & Esc & "[0m", IO.File.ReadAllText(folder & "/session.ans"))
        End Using
    End Sub

    <Fact>
    Public Sub RemoteResizeResizesTheWindowAndTheTerminal()
        Using server As New TelnetServer(), form As MainForm = Connect(server)
            ' The sequence asks for 30 rows and 100 columns; the form must resize its client area
            ' to the terminal's size for that grid.
            server.Send(Esc & "[8;30;100t")
            WaitFor(Function() form.tc.Columns = 100)
            Assert.Equal(30, form.tc.Rows)
            Assert.Equal(form.tc.GetSize(100, 30), form.ClientSize)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingSavesTheLoginAndTheSettingsForTheNextStart()
        Dim session As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".ans")
        Using server As New TelnetServer()
            ' Not in a Using block, because the test closes the form itself.
            Dim form As MainForm = Connect(server)
            form.tc.TerminalName = "saved"
            form.tc.Encoding = Text.Encoding.GetEncoding("windows-1251")
            ' Closing while connected ends the session and the recording.
            Answer(SaveAs(session))
            Click(form, "Start")
            server.Send("recorded")
            WaitFor(Function() form.tc.Screen.ToString().StartsWith("recorded"))
            form.Close()
            WaitFor(Function() server.Closed)
            ' Appending succeeds only after closing has released the recording file, and the
            ' result shows that only the text received before the close was recorded.
            IO.File.AppendAllText(session, " and closed")
            Assert.Equal("recorded and closed", IO.File.ReadAllText(session))
            Using again As MainForm = Start()
                Dim shown As String = Nothing
                ' Reads what the Login dialog shows and closes it, so the saved login can be
                ' checked without connecting again.
                Answer(Sub(dialog)
                           shown = DirectCast(dialog, Login).txtServer.Text & ":" & DirectCast(dialog, Login).txtPort.Text
                           dialog.Close()
                       End Sub)
                Click(again, "Connect")
                Assert.Equal("127.0.0.1:" & server.Port, shown)
                Assert.Equal("saved", again.tc.TerminalName)
                Assert.Equal("windows-1251", again.tc.Encoding.WebName)
            End Using
        End Using
    End Sub
End Class
