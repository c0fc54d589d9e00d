Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' A Telnet server on 127.0.0.1 for one connection; it answers an HTTP CONNECT request as a proxy would.
''' </summary>
Friend NotInheritable Class TelnetServer
    Implements IDisposable

    Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly _received As New StringBuilder()
    Private _client As TcpClient

    Public Sub New()
        _listener.Start()
        Dim accept As New Thread(AddressOf Serve)
        accept.IsBackground = True
        accept.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public ReadOnly Property Received As String
        Get
            SyncLock _received
                Return _received.ToString()
            End SyncLock
        End Get
    End Property

    Public Property Closed As Boolean

    Private Sub Serve()
        Try
            _client = _listener.AcceptTcpClient()
            Dim buffer(4095) As Byte
            Dim count As Integer = _client.GetStream().Read(buffer, 0, buffer.Length)
            While count > 0
                SyncLock _received
                    _received.Append(Encoding.GetEncoding(28591).GetString(buffer, 0, count))
                End SyncLock
                If Received.StartsWith("CONNECT ") AndAlso Received.EndsWith(vbCrLf & vbCrLf) Then
                    Send("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                End If
                count = _client.GetStream().Read(buffer, 0, buffer.Length)
            End While
        Catch ex As Exception
        End Try
        Closed = True
    End Sub

    Public Sub Send(ByVal text As String)
        WaitFor(Function() _client IsNot Nothing)
        Dim data As Byte() = Encoding.GetEncoding(28591).GetBytes(text)
        _client.GetStream().Write(data, 0, data.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Stop()
        If _client IsNot Nothing Then _client.Close()
    End Sub
End Class

Friend Module Ui
    ''' <summary>
    ''' Waits up to ten seconds for the condition, handling the forms' messages meanwhile.
    ''' </summary>
    Public Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim ends As Date = Date.UtcNow.AddSeconds(10)
        While Not condition() AndAlso Date.UtcNow < ends
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Assert.True(condition(), "Timed out waiting")
    End Sub

    ''' <summary>
    ''' Answers the next modal dialogs, in the order they open, with the given actions.
    ''' </summary>
    Public Sub Answer(ByVal ParamArray actions As Action(Of Form)())
        Dim pending As New Queue(Of Action(Of Form))(actions)
        Dim answered As New List(Of Form)
        Dim ticker As New System.Windows.Forms.Timer()
        ticker.Interval = 50
        AddHandler ticker.Tick,
            Sub()
                Dim dialog As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible AndAlso Not answered.Contains(f))
                If dialog Is Nothing Then Return
                answered.Add(dialog)
                If pending.Count = 1 Then ticker.Stop()
                ' Run outside the timer's event, so that a dialog the action opens gets answered too.
                dialog.BeginInvoke(pending.Dequeue(), dialog)
            End Sub
        ticker.Start()
    End Sub

    ''' <summary>
    ''' Closes a message box, noting its text.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)

    Public ReadOnly Property Note As Action(Of Form) = Sub(box)
                                                          Messages.Add(CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
                                                          box.Close()
                                                      End Sub

    ''' <summary>
    ''' Gets an action that enters a file name into a file dialog and saves.
    ''' </summary>
    Public Function SaveAs(ByVal fileName As String) As Action(Of Form)
        Return Sub(dialog)
                   Find(Of ComboBox)(dialog, Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                   Find(Of Button)(dialog, Function(b) b.Text.Contains("Save")).PerformClick()
               End Sub
    End Function

    Public Function Find(Of T As Control)(ByVal parent As Control, ByVal test As Func(Of T, Boolean)) As T
        For Each child As Control In parent.Controls
            If TypeOf child Is T AndAlso test(DirectCast(child, T)) Then Return DirectCast(child, T)
            Dim found As T = Find(child, test)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Clicks the toolbar button with the text, as a user would.
    ''' </summary>
    Public Sub Click(ByVal form As MainForm, ByVal text As String)
        Find(Of Button)(form.toolbar, Function(b) b.Text = text AndAlso b.Visible).PerformClick()
    End Sub
End Module
