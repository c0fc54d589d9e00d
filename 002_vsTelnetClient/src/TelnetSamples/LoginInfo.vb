' Holds Telnet server and proxy connection settings and round-trips them through Util's named
' property store. SaveConfig writes each value under a fixed key, and the shared LoadConfig builds
' a fresh instance by reading the same keys back with defaults.
Imports ComponentPro.Net

Namespace TelnetSamples
    Public Class LoginInfo
        Public Property Server As String
        Public Property Port As Integer
        Public Property ProxyServer As String
        Public Property ProxyPort As Integer
        Public Property ProxyUser As String
        Public Property ProxyPassword As String
        Public Property ProxyDomain As String
        Public Property ProxyType As ProxyType
        Public Property ProxyMethod As ProxyHttpConnectAuthMethod
        Public Sub SaveConfig()
            Util.SaveProperty("Server", Server)
            Util.SaveProperty("Port", Port)
            Util.SaveProperty("ProxyServer", ProxyServer)
            Util.SaveProperty("ProxyPort", ProxyPort)
            Util.SaveProperty("ProxyUser", ProxyUser)
            Util.SaveProperty("ProxyPassword", ProxyPassword)
            Util.SaveProperty("ProxyDomain", ProxyDomain)
            ' Enums are written as their integer values, which LoadConfig casts back, so these key
            ' strings must match those read there.
            Util.SaveProperty("ProxyType", CInt(ProxyType))
            Util.SaveProperty("ProxyMethod", CInt(ProxyMethod))
        End Sub
        Public Shared Function LoadConfig() As LoginInfo
            ' Each call returns a new instance; nothing is cached between calls.
            Dim info As New LoginInfo()
            info.Server = CStr(Util.GetProperty("Server", String.Empty))
            ' Missing keys fall back to defaults: port 23, proxy port 1080, empty strings, and
            ' enum value 0.
            info.Port = Util.GetIntProperty("Port", 23)
            info.ProxyServer = CStr(Util.GetProperty("ProxyServer", String.Empty))
            info.ProxyPort = Util.GetIntProperty("ProxyPort", 1080)
            info.ProxyUser = CStr(Util.GetProperty("ProxyUser", String.Empty))
            info.ProxyPassword = CStr(Util.GetProperty("ProxyPassword", String.Empty))
            info.ProxyDomain = CStr(Util.GetProperty("ProxyDomain", String.Empty))
            info.ProxyType = CType(Util.GetIntProperty("ProxyType", 0), ProxyType)
            info.ProxyMethod = CType(Util.GetIntProperty("ProxyMethod", 0), ProxyHttpConnectAuthMethod)
            Return info
        End Function
    End Class
End Namespace
