' A settings page for the terminal's colours, cursor style and clipboard options, read from and
' written to the shared _ctrl terminal control. UpdateData(True) copies the control's values into
' the page's fields. UpdateData(False) copies them back. Reset fills in default values without
' touching the control; they reach the control only on a later UpdateData(False).
Imports ComponentPro.Net.Terminal

Namespace TelnetSamples.Pages
    Friend Partial Class AppearancePage
        Inherits BasePage

        Public Sub New()
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' Shared by every instance of the page and used without a null check, so it must be set
        ''' before UpdateData is called.
        ''' </summary>
        Friend Shared _ctrl As TelnetTerminalControl

        Private _dataInit As Boolean

        Public Overrides Sub UpdateData(ByVal updateUi As Boolean)
            If Not updateUi Then
                ' The page writes back only after it has loaded the control's values once. A page
                ' that was never shown therefore cannot overwrite the terminal with its unset
                ' selections.
                If _dataInit Then
                    _ctrl.ForeColorIndex = Me.cbxForeColor.SelectedIndex
                    _ctrl.BackColorIndex = Me.cbxBackColor.SelectedIndex
                    _ctrl.NormalCursorColorIndex = Me.cbxCursorColor.SelectedIndex
                    ' The cursor-style combo's item order must follow the TerminalCursorStyles
                    ' values, because the index is cast both ways.
                    _ctrl.CursorStyles = CType(Me.cbxCursorStyle.SelectedIndex, TerminalCursorStyles)
                    _ctrl.AllowCopyingToClipboard = Me.chkAllowCopying.Checked
                    _ctrl.AllowPastingFromClipboard = Me.chkAllowPasting.Checked
                End If
            Else
                _dataInit = True

                Me.cbxForeColor.SelectedIndex = _ctrl.ForeColorIndex
                Me.cbxBackColor.SelectedIndex = _ctrl.BackColorIndex
                Me.cbxCursorColor.SelectedIndex = _ctrl.NormalCursorColorIndex
                Me.cbxCursorStyle.SelectedIndex = CInt(_ctrl.CursorStyles)
                Me.chkAllowCopying.Checked = _ctrl.AllowCopyingToClipboard
                Me.chkAllowPasting.Checked = _ctrl.AllowPastingFromClipboard
            End If
        End Sub

        Public Overrides Sub Reset()
            Me.cbxForeColor.SelectedIndex = CInt(TerminalDefaultColor.White)
            Me.cbxBackColor.SelectedIndex = CInt(TerminalDefaultColor.Black)
            Me.cbxCursorColor.SelectedIndex = CInt(TerminalDefaultColor.Default)
            Me.cbxCursorStyle.SelectedIndex = CInt(TerminalCursorStyles.Normal)
            Me.chkAllowCopying.Checked = True
            Me.chkAllowPasting.Checked = True
        End Sub
    End Class
End Namespace
