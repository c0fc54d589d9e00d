Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Text
Imports System.Windows.Forms
Imports System.Drawing

Namespace TelnetSamples.Pages
    Partial Friend Class TerminalPage
        ''' <summary> 
        ''' Required designer variable.
        ''' </summary>
        Private components As System.ComponentModel.IContainer = Nothing

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso (components IsNot Nothing) Then
                components.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

#Region "Component Generated Code"

        ''' <summary> 
        ''' Required method for Designer support - do not modify 
        ''' the contents of this method with the code editor.
        ''' </summary>
        Private Sub InitializeComponent()
            Me.label3 = New System.Windows.Forms.Label()
            Me.lblTimeout = New System.Windows.Forms.Label()
            Me.txtTimeout = New System.Windows.Forms.TextBox()
            Me.chkLocalEcho = New System.Windows.Forms.CheckBox()
            Me.label1 = New System.Windows.Forms.Label()
            Me.cbxEncoding = New System.Windows.Forms.ComboBox()
            Me.cbxHomeEndKeys = New System.Windows.Forms.ComboBox()
            Me.label2 = New System.Windows.Forms.Label()
            Me.cbxKeyMode = New System.Windows.Forms.ComboBox()
            Me.lblKeyMode = New System.Windows.Forms.Label()
            Me.cbxBackspaceKey = New System.Windows.Forms.ComboBox()
            Me.lblBackspace = New System.Windows.Forms.Label()
            Me.cbxCursorKey = New System.Windows.Forms.ComboBox()
            Me.lblCursorKey = New System.Windows.Forms.Label()
            Me.cbxNewLineType = New System.Windows.Forms.ComboBox()
            Me.lblNewLineType = New System.Windows.Forms.Label()
            Me.txtTerminalName = New System.Windows.Forms.TextBox()
            Me.lblTerminalName = New System.Windows.Forms.Label()
            Me.chkAutoWrap = New System.Windows.Forms.CheckBox()
            Me.SuspendLayout()
            ' 
            ' label3
            ' 
            Me.label3.BackColor = System.Drawing.Color.White
            Me.label3.Cursor = System.Windows.Forms.Cursors.Default
            Me.label3.Font = New System.Drawing.Font("Arial", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0)
            Me.label3.ForeColor = System.Drawing.SystemColors.ControlText
            Me.label3.Location = New System.Drawing.Point(181, 245)
            Me.label3.Name = "label3"
            Me.label3.RightToLeft = System.Windows.Forms.RightToLeft.No
            Me.label3.Size = New System.Drawing.Size(10, 14)
            Me.label3.TabIndex = 101
            Me.label3.Text = "s"
            ' 
            ' lblTimeout
            ' 
            Me.lblTimeout.BackColor = System.Drawing.Color.White
            Me.lblTimeout.Cursor = System.Windows.Forms.Cursors.Default
            Me.lblTimeout.Font = New System.Drawing.Font("Arial", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0)
            Me.lblTimeout.ForeColor = System.Drawing.SystemColors.ControlText
            Me.lblTimeout.Location = New System.Drawing.Point(14, 245)
            Me.lblTimeout.Name = "lblTimeout"
            Me.lblTimeout.RightToLeft = System.Windows.Forms.RightToLeft.No
            Me.lblTimeout.Size = New System.Drawing.Size(48, 14)
            Me.lblTimeout.TabIndex = 100
            Me.lblTimeout.Text = "Timeout:"
            ' 
            ' txtTimeout
            ' 
            Me.txtTimeout.AcceptsReturn = True
            Me.txtTimeout.BackColor = System.Drawing.SystemColors.Window
            Me.txtTimeout.Cursor = System.Windows.Forms.Cursors.IBeam
            Me.txtTimeout.Font = New System.Drawing.Font("Arial", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0)
            Me.txtTimeout.Location = New System.Drawing.Point(141, 242)
            Me.txtTimeout.MaxLength = 3
            Me.txtTimeout.Name = "txtTimeout"
            Me.txtTimeout.RightToLeft = System.Windows.Forms.RightToLeft.No
            Me.txtTimeout.Size = New System.Drawing.Size(36, 20)
            Me.txtTimeout.TabIndex = 95
            Me.txtTimeout.Text = "30"
            Me.txtTimeout.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
            ' 
            ' chkLocalEcho
            ' 
            Me.chkLocalEcho.Checked = True
            Me.chkLocalEcho.CheckState = System.Windows.Forms.CheckState.Checked
            Me.chkLocalEcho.Location = New System.Drawing.Point(243, 179)
            Me.chkLocalEcho.Name = "chkLocalEcho"
            Me.chkLocalEcho.Size = New System.Drawing.Size(80, 26)
            Me.chkLocalEcho.TabIndex = 91
            Me.chkLocalEcho.Text = "Local Echo"
            ' 
            ' label1
            ' 
            Me.label1.Location = New System.Drawing.Point(14, 155)
            Me.label1.Name = "label1"
            Me.label1.Size = New System.Drawing.Size(55, 13)
            Me.label1.TabIndex = 99
            Me.label1.Text = "Encoding:"
            ' 
            ' cbxEncoding
            ' 
            Me.cbxEncoding.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cbxEncoding.Location = New System.Drawing.Point(141, 152)
            Me.cbxEncoding.Name = "cbxEncoding"
            Me.cbxEncoding.Size = New System.Drawing.Size(272, 21)
            Me.cbxEncoding.TabIndex = 90
            ' 
            ' cbxHomeEndKeys
            ' 
            Me.cbxHomeEndKeys.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cbxHomeEndKeys.FormattingEnabled = True
            Me.cbxHomeEndKeys.Items.AddRange(New Object() {"Standard", "Rxvt"})
            Me.cbxHomeEndKeys.Location = New System.Drawing.Point(141, 91)
            Me.cbxHomeEndKeys.Name = "cbxHomeEndKeys"
            Me.cbxHomeEndKeys.Size = New System.Drawing.Size(272, 21)
            Me.cbxHomeEndKeys.TabIndex = 88
            ' 
            ' label2
            ' 
            Me.label2.Location = New System.Drawing.Point(14, 94)
            Me.label2.Name = "label2"
            Me.label2.Size = New System.Drawing.Size(95, 13)
            Me.label2.TabIndex = 98
            Me.label2.Text = "Home && End Keys:"
            ' 
            ' cbxKeyMode
            ' 
            Me.cbxKeyMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cbxKeyMode.FormattingEnabled = True
            Me.cbxKeyMode.Items.AddRange(New Object() {"Esc Number with Control Keys", "Esc Number", "Linux", "Xterm R6", "Vt400", "Vt100+", "Sco", "Vt52"})
            Me.cbxKeyMode.Location = New System.Drawing.Point(141, 37)
            Me.cbxKeyMode.Name = "cbxKeyMode"
            Me.cbxKeyMode.Size = New System.Drawing.Size(272, 21)
            Me.cbxKeyMode.TabIndex = 87
            ' 
            ' lblKeyMode
            ' 
            Me.lblKeyMode.Location = New System.Drawing.Point(14, 40)
            Me.lblKeyMode.Name = "lblKeyMode"
            Me.lblKeyMode.Size = New System.Drawing.Size(63, 13)
            Me.lblKeyMode.TabIndex = 97
            Me.lblKeyMode.Text = "Keys Mode:"
            ' 
            ' cbxBackspaceKey
            ' 
            Me.cbxBackspaceKey.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cbxBackspaceKey.FormattingEnabled = True
            Me.cbxBackspaceKey.Items.AddRange(New Object() {"Control + H  - Backspace key 0x08", "Control + ? - Delete key 0x7F"})
            Me.cbxBackspaceKey.Location = New System.Drawing.Point(141, 119)
            Me.cbxBackspaceKey.Name = "cbxBackspaceKey"
            Me.cbxBackspaceKey.Size = New System.Drawing.Size(272, 21)
            Me.cbxBackspaceKey.TabIndex = 89
            ' 
            ' lblBackspace
            ' 
            Me.lblBackspace.Location = New System.Drawing.Point(14, 122)
            Me.lblBackspace.Name = "lblBackspace"
            Me.lblBackspace.Size = New System.Drawing.Size(85, 13)
            Me.lblBackspace.TabIndex = 96
            Me.lblBackspace.Text = "Backspace Key:"
            ' 
            ' cbxCursorKey
            ' 
            Me.cbxCursorKey.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cbxCursorKey.FormattingEnabled = True
            Me.cbxCursorKey.Items.AddRange(New Object() {"Normal", "Application"})
            Me.cbxCursorKey.Location = New System.Drawing.Point(141, 64)
            Me.cbxCursorKey.Name = "cbxCursorKey"
            Me.cbxCursorKey.Size = New System.Drawing.Size(272, 21)
            Me.cbxCursorKey.TabIndex = 86
            ' 
            ' lblCursorKey
            ' 
            Me.lblCursorKey.Location = New System.Drawing.Point(14, 67)
            Me.lblCursorKey.Name = "lblCursorKey"
            Me.lblCursorKey.Size = New System.Drawing.Size(61, 13)
            Me.lblCursorKey.TabIndex = 94
            Me.lblCursorKey.Text = "Cursor Key:"
            ' 
            ' cbxNewLineType
            ' 
            Me.cbxNewLineType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cbxNewLineType.FormattingEnabled = True
            Me.cbxNewLineType.Items.AddRange(New Object() {"<CR> - 0x0D", "<CR><LF> - 0x0D 0x0A"})
            Me.cbxNewLineType.Location = New System.Drawing.Point(141, 205)
            Me.cbxNewLineType.Name = "cbxNewLineType"
            Me.cbxNewLineType.Size = New System.Drawing.Size(272, 21)
            Me.cbxNewLineType.TabIndex = 85
            ' 
            ' lblNewLineType
            ' 
            Me.lblNewLineType.Location = New System.Drawing.Point(14, 208)
            Me.lblNewLineType.Name = "lblNewLineType"
            Me.lblNewLineType.Size = New System.Drawing.Size(55, 13)
            Me.lblNewLineType.TabIndex = 93
            Me.lblNewLineType.Text = "New Line:"
            ' 
            ' txtTerminalName
            ' 
            Me.txtTerminalName.Location = New System.Drawing.Point(141, 10)
            Me.txtTerminalName.Name = "txtTerminalName"
            Me.txtTerminalName.Size = New System.Drawing.Size(272, 20)
            Me.txtTerminalName.TabIndex = 84
            ' 
            ' lblTerminalName
            ' 
            Me.lblTerminalName.Location = New System.Drawing.Point(14, 14)
            Me.lblTerminalName.Name = "lblTerminalName"
            Me.lblTerminalName.Size = New System.Drawing.Size(81, 13)
            Me.lblTerminalName.TabIndex = 92
            Me.lblTerminalName.Text = "Terminal Name:"
            ' 
            ' chkAutoWrap
            ' 
            Me.chkAutoWrap.Location = New System.Drawing.Point(141, 179)
            Me.chkAutoWrap.Name = "chkAutoWrap"
            Me.chkAutoWrap.Size = New System.Drawing.Size(77, 26)
            Me.chkAutoWrap.TabIndex = 102
            Me.chkAutoWrap.Text = "Auto Wrap"
            ' 
            ' TerminalPage
            ' 
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6F, 13F)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.BackColor = System.Drawing.Color.White
            Me.Controls.Add(Me.chkAutoWrap)
            Me.Controls.Add(Me.label3)
            Me.Controls.Add(Me.lblTimeout)
            Me.Controls.Add(Me.txtTimeout)
            Me.Controls.Add(Me.chkLocalEcho)
            Me.Controls.Add(Me.label1)
            Me.Controls.Add(Me.cbxEncoding)
            Me.Controls.Add(Me.cbxHomeEndKeys)
            Me.Controls.Add(Me.label2)
            Me.Controls.Add(Me.cbxKeyMode)
            Me.Controls.Add(Me.lblKeyMode)
            Me.Controls.Add(Me.cbxBackspaceKey)
            Me.Controls.Add(Me.lblBackspace)
            Me.Controls.Add(Me.cbxCursorKey)
            Me.Controls.Add(Me.lblCursorKey)
            Me.Controls.Add(Me.cbxNewLineType)
            Me.Controls.Add(Me.lblNewLineType)
            Me.Controls.Add(Me.txtTerminalName)
            Me.Controls.Add(Me.lblTerminalName)
            Me.Name = "TerminalPage"
            Me.Size = New System.Drawing.Size(458, 290)
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub

#End Region

        Public label3 As Label

        Public lblTimeout As Label

        Public txtTimeout As TextBox

        Private chkLocalEcho As CheckBox

        Private label1 As Label

        Private cbxEncoding As ComboBox

        Private cbxHomeEndKeys As ComboBox

        Private label2 As Label

        Private cbxKeyMode As ComboBox

        Private lblKeyMode As Label

        Private cbxBackspaceKey As ComboBox

        Private lblBackspace As Label

        Private cbxCursorKey As ComboBox

        Private lblCursorKey As Label

        Private cbxNewLineType As ComboBox

        Private lblNewLineType As Label

        Private txtTerminalName As TextBox

        Private lblTerminalName As Label

        Private chkAutoWrap As CheckBox
    End Class
End Namespace
