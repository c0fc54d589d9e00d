' Static helpers for the sample: per-user registry storage, error dialogs and greying a form's
' system-menu item through User32 calls. Every registry helper opens the same HKCU subkey with
' CreateSubKey, so the key is created on first use. Read and write failures are swallowed, and
' reads fall back to the caller's default. The error dialogs prefer the inner exception's message.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Windows.Forms


Namespace TelnetSamples
    ''' <summary>
    ''' Summary description for Util.
    ''' </summary>
    Public NotInheritable Class Util
        ''' <summary>
        ''' MF_BYCOMMAND is zero, so EnableMenuItem treats its item argument as a command ID rather
        ''' than a position.
        ''' </summary>
        Private Const MF_BYCOMMAND As Integer = &H0
        Private Const MF_ENABLED As Integer = &H0
        Private Const MF_GRAYED As Integer = &H1

        ''' <summary>
        ''' Private constructor: all members are Shared, and the class is not meant to be
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub
        Private Declare Function RemoveMenu Lib "User32" ( _
            ByVal hMenu As IntPtr, _
            ByVal nPosition As Integer, _
            ByVal wFlags As Integer) As Integer

        Private Declare Function GetSystemMenu Lib "User32" ( _
            ByVal hWnd As IntPtr, _
            ByVal bRevert As Boolean) As IntPtr

        Private Declare Function EnableMenuItem Lib "User32" ( _
            ByVal hMenu As IntPtr, _
            ByVal hMenuItem As IntPtr, _
            ByVal nEnable As Integer) As Boolean

        Private Declare Function GetMenuItemID Lib "User32" ( _
            ByVal hMenu As IntPtr, _
            ByVal nPos As Integer) As IntPtr

        Private Declare Function GetMenuItemCount Lib "User32" ( _
            ByVal hMenu As IntPtr) As Integer


        Public Shared Sub SaveProperty(ByVal keyName As String, ByVal value As Object)
            Try
                ' Any exception from opening the key or writing the value is ignored, so a failed
                ' save leaves no trace.
                Using pKey As RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\LANVITRO\TelnetClient")
                    pKey.SetValue(keyName, value)
                End Using
            Catch
            End Try
        End Sub

        Public Shared Function GetProperty(ByVal keyName As String, ByVal defaultValue As Object) As Object
            Try
                Using pKey As RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\LANVITRO\TelnetClient")
                    ' Missing names return defaultValue; an exception also returns it.
                    Return pKey.GetValue(keyName, defaultValue)
                End Using
            Catch
                Return defaultValue
            End Try
        End Function

        Public Shared Function GetProperty(ByVal keyName As String) As Object
            ' Returns Nothing when the name is absent or the read fails.
            Return GetProperty(keyName, Nothing)
        End Function

        Public Shared Function GetIntProperty(ByVal keyName As String, ByVal defaultValue As Integer) As Integer
            Try
                Using pKey As RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\LANVITRO\TelnetClient")
                    ' The stored value goes through ToString and Integer.Parse. "42" yields 42,
                    ' while "abc" or an out-of-range number throws and yields defaultValue.
                    Return Integer.Parse(pKey.GetValue(keyName, defaultValue).ToString())
                End Using
            Catch
                Return defaultValue
            End Try
        End Function

        Public Shared Function GetLongProperty(ByVal keyName As String, ByVal defaultValue As Long) As Long
            Try
                Using pKey As RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\LANVITRO\TelnetClient")
                    ' Same conversion as GetIntProperty but parsed as Long.
                    Return Long.Parse(pKey.GetValue(keyName, defaultValue).ToString())
                End Using
            Catch
                Return defaultValue
            End Try
        End Function

        Public Shared Sub ShowError(ByVal exc As Exception)
            Dim msg As String
            ' The inner exception, when present, supplies the message instead of the outer one.
            If exc.InnerException IsNot Nothing Then
                msg = exc.InnerException.Message
            Else
                msg = exc.Message
            End If
            ' Any message containing "Bad message" is replaced by a fixed explanatory text.
            If msg.IndexOf("Bad message") <> -1 Then
                msg = "Item already exists or no permission"
            End If
            System.Windows.Forms.MessageBox.Show(String.Format("An error occurred: {0}", msg), "Error")
        End Sub

        Public Shared Sub ShowError(ByVal exc As Exception, ByVal msg As String)
            Dim errMsg As String
            If exc.InnerException IsNot Nothing Then
                errMsg = exc.InnerException.Message
            Else
                errMsg = exc.Message
            End If
            If errMsg.IndexOf("Bad message") <> -1 Then
                errMsg = "Item already exists or no permission"
            End If
            ' The caller's context comes first, e.g. "Invalid Timeout. An error occurred: Input
            ' string was not in a correct format."
            System.Windows.Forms.MessageBox.Show(String.Format("{0}. An error occurred: {1}", msg, errMsg), "Error")
        End Sub

        Public Shared Sub EnableCloseButton(ByVal form As Form, ByVal enable As Boolean)
            ' bRevert False returns the form's existing system menu instead of resetting it.
            Dim hMenu As IntPtr = GetSystemMenu(form.Handle, False)
            Dim nCount As Integer = GetMenuItemCount(hMenu)
            ' Takes the command ID of the last item in the system menu (position nCount - 1). That
            ' item is then enabled or greyed by ID.
            Dim hMenuItem As IntPtr = GetMenuItemID(hMenu, nCount - 1)
            If enable Then
                EnableMenuItem(hMenu, hMenuItem, MF_ENABLED)
            Else
                EnableMenuItem(hMenu, hMenuItem, MF_GRAYED)
            End If
        End Sub
    End Class
End Namespace
