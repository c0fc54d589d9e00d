' Settings page that copies terminal options between its form controls and the shared
' TelnetTerminalControl in `_ctrl`. UpdateData(True) loads the control's values into the form and
' marks the page as loaded. UpdateData(False) writes the form back to the control only after that
' first load. Encodings are chosen from a fixed name list; each combo-box index maps back to the
' same position in that list. Reset fills the form with default values without touching the
' control.
Imports System.Text

Imports ComponentPro.Net.Terminal

Namespace TelnetSamples.Pages
    Friend Partial Class TerminalPage
        Inherits BasePage

        Public Sub New()
            InitializeComponent()

            ' Field initializers run before this body, so `_encodingNames` is filled here. Items
            ' are added in array order, so combo index i always means `_encodingNames(i)`.
            For i As Integer = 0 To _encodingNames.Length - 1
                Dim encodingName As String = _encodingNames(i)
                cbxEncoding.Items.Add(New EncodingListItem(encodingName))
            Next
        End Sub

        ''' <summary>
        ''' Shared by every instance of the page; it must be assigned before UpdateData runs, since
        ''' both branches dereference it.
        ''' </summary>
        Friend Shared _ctrl As TelnetTerminalControl

        ''' <summary>
        ''' Stays False until the control's values have been loaded into the form, so an early save
        ''' cannot push unloaded defaults into the control.
        ''' </summary>
        Private _dataInit As Boolean

        Private ReadOnly _encodingNames As String() = {"iso-8859-1", _
            "iso-8859-2", "iso-8859-4", "iso-8859-5", "iso-8859-7", "iso-8859-9", "iso-8859-13", _
            "iso-8859-15", "windows-1250", "windows-1251", "windows-1252", _
            "windows-1253", "windows-1254", "windows-1255", "windows-1256", _
            "windows-1257", "windows-1258", "IBM437", "UTF-8"}

        Public Overrides Sub UpdateData(ByVal updateUi As Boolean)
            If Not updateUi Then
                If _dataInit Then
                    _ctrl.TerminalName = Me.txtTerminalName.Text
                    ' Casting SelectedIndex to the enum assumes each combo box lists its items in
                    ' the enum's value order.
                    _ctrl.NewLineType = CType(Me.cbxNewLineType.SelectedIndex, TerminalNewLineType)
                    _ctrl.CursorKeys = CType(Me.cbxCursorKey.SelectedIndex, TerminalCursorKeys)
                    _ctrl.KeysMode = CType(Me.cbxKeyMode.SelectedIndex, TerminalKeysMode)
                    _ctrl.HomeAndEndKeys = CType(Me.cbxHomeEndKeys.SelectedIndex, TerminalHomeAndEndKeys)
                    _ctrl.BackspaceKey = CType(Me.cbxBackspaceKey.SelectedIndex, TerminalBackspaceKey)
                    _ctrl.Encoding = Encoding.GetEncoding(_encodingNames(Me.cbxEncoding.SelectedIndex))
                    _ctrl.LocalEcho = Me.chkLocalEcho.Checked
                    _ctrl.AutoWrap = Me.chkAutoWrap.Checked

                    Dim timeoutValue As Integer

                    ' Every setting above has already been applied, so a bad timeout returns with
                    ' those kept and only Timeout left unchanged.
                    Try
                        timeoutValue = Integer.Parse(txtTimeout.Text)
                    Catch exc As Exception
                        Util.ShowError(exc, "Invalid Timeout")
                        Return
                    End Try

                    If timeoutValue < 1 Then
                        MessageBox.Show("Invalid timeout, it must be greater than or equal to 1", "Error", _
                           MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    End If

                    ' The form shows seconds and the control stores milliseconds, so 30 becomes
                    ' 30000.
                    _ctrl.Timeout = timeoutValue * 1000
                End If
            Else
                _dataInit = True

                Me.txtTerminalName.Text = _ctrl.TerminalName

                Me.cbxNewLineType.SelectedIndex = CInt(_ctrl.NewLineType)

                Me.cbxCursorKey.SelectedIndex = CInt(_ctrl.CursorKeys)

                Me.cbxKeyMode.SelectedIndex = CInt(_ctrl.KeysMode)

                Me.cbxHomeEndKeys.SelectedIndex = CInt(_ctrl.HomeAndEndKeys)

                Me.cbxBackspaceKey.SelectedIndex = CInt(_ctrl.BackspaceKey)

                For i As Integer = 0 To _encodingNames.Length - 1
                    Dim encodingName As String = _encodingNames(i)

                    ' Matches the control's WebName case-insensitively. If no name matches, the
                    ' combo box keeps its previous selection.
                    If String.Equals(encodingName, _ctrl.Encoding.WebName, StringComparison.OrdinalIgnoreCase) Then
                        Me.cbxEncoding.SelectedIndex = i
                    End If
                Next

                Me.chkLocalEcho.Checked = _ctrl.LocalEcho
                Me.chkAutoWrap.Checked = _ctrl.AutoWrap

                ' VB's `/` divides as floating point, so a Timeout of 1500 shows as "1.5" and
                ' 30000 as "30".
                Me.txtTimeout.Text = (_ctrl.Timeout / 1000).ToString()
            End If
        End Sub

        Public Overrides Sub Reset()
            ' Timeout default is in seconds, matching the unit UpdateData expects.
            Me.txtTimeout.Text = "30"
            Me.txtTerminalName.Text = "tterm"
            Me.cbxNewLineType.SelectedIndex = CInt(TerminalNewLineType.CarriageReturnAndLineFeed)
            Me.cbxCursorKey.SelectedIndex = CInt(TerminalCursorKeys.Application)
            Me.cbxKeyMode.SelectedIndex = CInt(TerminalKeysMode.Vt400)
            Me.cbxHomeEndKeys.SelectedIndex = CInt(TerminalHomeAndEndKeys.Standard)
            Me.cbxBackspaceKey.SelectedIndex = CInt(TerminalBackspaceKey.ControlH)
            ' Index 0 is the first entry of `_encodingNames`.
            Me.cbxEncoding.SelectedIndex = 0
            Me.chkAutoWrap.Checked = True
            Me.chkLocalEcho.Checked = True
        End Sub
    End Class

    ''' <summary>
    ''' Combo-box entry that wraps an Encoding. Encoding.GetEncoding throws for a name it does not
    ''' recognize, so a bad entry in the name list fails at construction.
    ''' </summary>
    Friend Class EncodingListItem
        Public ReadOnly Property CodePage() As Integer
            Get
                Return _encoding.CodePage
            End Get
        End Property

        Private ReadOnly _encoding As Encoding
        Public ReadOnly Property Encoding() As Encoding
            Get
                Return _encoding
            End Get
        End Property

        Public Sub New(ByVal encodingName As String)
            _encoding = System.Text.Encoding.GetEncoding(encodingName)
        End Sub

        ''' <summary>
        ''' The text shown in the list: the header name followed by the display name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0} {1}", _encoding.HeaderName, _encoding.EncodingName)
        End Function
    End Class
End Namespace
