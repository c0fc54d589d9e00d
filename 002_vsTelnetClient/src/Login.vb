' Shows a login dialog that edits a LoginInfo object passed in by the caller. The constructor
' copies the object's server, port and proxy fields into the dialog's controls. OK checks that
' both ports are integers, writes every field back into that same object and closes the dialog
' with DialogResult.OK. Only the OK handler here writes to the object.
Imports ComponentPro.Net
Imports vsTelnetClient.TelnetSamples

''' <summary>
''' Asks for the server to connect to and the proxy to go through; OK writes them into the LoginInfo.
''' </summary>
Public Class Login
    ''' <summary>
    ''' The caller's object; OK writes its results back here, where the caller reads them after the
    ''' dialog closes.
    ''' </summary>
    Private ReadOnly _info As LoginInfo

    Public Sub New(ByVal info As LoginInfo)
        InitializeComponent()

        _info = info
        txtServer.Text = info.Server
        txtPort.Text = info.Port.ToString()
        ' The combo's item order must match the ProxyType values, because the index is cast
        ' straight to and from the enum here and in the OK handler.
        cbxProxyType.SelectedIndex = CInt(info.ProxyType)
        txtProxyServer.Text = info.ProxyServer
        txtProxyPort.Text = info.ProxyPort.ToString()
        txtUser.Text = info.ProxyUser
        txtPassword.Text = info.ProxyPassword
        txtDomain.Text = info.ProxyDomain
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim port, proxyPort As Integer
        ' Both ports are checked before anything is written, so a bad entry leaves the LoginInfo
        ' unchanged and the dialog open. For example, "23" with an empty proxy port fails, so a
        ' direct login still needs a number such as "0" in the proxy port.
        If Not Integer.TryParse(txtPort.Text, port) OrElse Not Integer.TryParse(txtProxyPort.Text, proxyPort) Then
            MessageBox.Show("The ports must be numbers.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        _info.Server = txtServer.Text
        _info.Port = port
        _info.ProxyType = CType(cbxProxyType.SelectedIndex, ProxyType)
        _info.ProxyServer = txtProxyServer.Text
        _info.ProxyPort = proxyPort
        _info.ProxyUser = txtUser.Text
        _info.ProxyPassword = txtPassword.Text
        _info.ProxyDomain = txtDomain.Text
        ' Setting DialogResult is what makes the dialog's caller see OK.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Login_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = My.Application.Info.ProductName
    End Sub
End Class
