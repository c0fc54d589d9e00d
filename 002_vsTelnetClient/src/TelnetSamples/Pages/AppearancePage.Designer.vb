Namespace TelnetSamples.Pages
    Partial Friend Class AppearancePage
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
            Me.lblForeColor = New System.Windows.Forms.Label()
            Me.cbxForeColor = New System.Windows.Forms.ComboBox()
            Me.lblBackColor = New System.Windows.Forms.Label()
            Me.cbxBackColor = New System.Windows.Forms.ComboBox()
            Me.lblCursorColor = New System.Windows.Forms.Label()
            Me.cbxCursorColor = New System.Windows.Forms.ComboBox()
            Me.lblCursorStyle = New System.Windows.Forms.Label()
            Me.cbxCursorStyle = New System.Windows.Forms.ComboBox()
            Me.chkAllowCopying = New System.Windows.Forms.CheckBox()
            Me.chkAllowPasting = New System.Windows.Forms.CheckBox()
            Me.SuspendLayout()
            ' 
            ' lblForeColor
            ' 
            Me.lblForeColor.Location = New System.Drawing.Point(14, 14)
            Me.lblForeColor.Name = "lblForeColor"
            Me.lblForeColor.Size = New System.Drawing.Size(110, 13)
            Me.lblForeColor.TabIndex = 90
            Me.lblForeColor.Text = "Text Color:"
            ' 
            ' cbxForeColor
            ' 
            Me.cbxForeColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cbxForeColor.Items.AddRange(New Object() {"Black", "Red", "Green", "Yellow", "Blue", "Magenta", "Cyan", "White"})
            Me.cbxForeColor.Location = New System.Drawing.Point(141, 10)
            Me.cbxForeColor.Name = "cbxForeColor"
            Me.cbxForeColor.Size = New System.Drawing.Size(272, 21)
            Me.cbxForeColor.TabIndex = 84
            ' 
            ' lblBackColor
            ' 
            Me.lblBackColor.Location = New System.Drawing.Point(14, 40)
            Me.lblBackColor.Name = "lblBackColor"
            Me.lblBackColor.Size = New System.Drawing.Size(110, 13)
            Me.lblBackColor.TabIndex = 91
            Me.lblBackColor.Text = "Background Color:"
            ' 
            ' cbxBackColor
            ' 
            Me.cbxBackColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cbxBackColor.Items.AddRange(New Object() {"Black", "Red", "Green", "Yellow", "Blue", "Magenta", "Cyan", "White"})
            Me.cbxBackColor.Location = New System.Drawing.Point(141, 37)
            Me.cbxBackColor.Name = "cbxBackColor"
            Me.cbxBackColor.Size = New System.Drawing.Size(272, 21)
            Me.cbxBackColor.TabIndex = 85
            ' 
            ' lblCursorColor
            ' 
            Me.lblCursorColor.Location = New System.Drawing.Point(14, 67)
            Me.lblCursorColor.Name = "lblCursorColor"
            Me.lblCursorColor.Size = New System.Drawing.Size(110, 13)
            Me.lblCursorColor.TabIndex = 92
            Me.lblCursorColor.Text = "Cursor Color:"
            ' 
            ' cbxCursorColor
            ' 
            Me.cbxCursorColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cbxCursorColor.Items.AddRange(New Object() {"Black", "Red", "Green", "Yellow", "Blue", "Magenta", "Cyan", "White", "Default"})
            Me.cbxCursorColor.Location = New System.Drawing.Point(141, 64)
            Me.cbxCursorColor.Name = "cbxCursorColor"
            Me.cbxCursorColor.Size = New System.Drawing.Size(272, 21)
            Me.cbxCursorColor.TabIndex = 86
            ' 
            ' lblCursorStyle
            ' 
            Me.lblCursorStyle.Location = New System.Drawing.Point(14, 94)
            Me.lblCursorStyle.Name = "lblCursorStyle"
            Me.lblCursorStyle.Size = New System.Drawing.Size(110, 13)
            Me.lblCursorStyle.TabIndex = 93
            Me.lblCursorStyle.Text = "Cursor Style:"
            ' 
            ' cbxCursorStyle
            ' 
            Me.cbxCursorStyle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cbxCursorStyle.Items.AddRange(New Object() {"Block", "Underline"})
            Me.cbxCursorStyle.Location = New System.Drawing.Point(141, 91)
            Me.cbxCursorStyle.Name = "cbxCursorStyle"
            Me.cbxCursorStyle.Size = New System.Drawing.Size(272, 21)
            Me.cbxCursorStyle.TabIndex = 87
            ' 
            ' chkAllowCopying
            ' 
            Me.chkAllowCopying.Location = New System.Drawing.Point(141, 119)
            Me.chkAllowCopying.Name = "chkAllowCopying"
            Me.chkAllowCopying.Size = New System.Drawing.Size(272, 26)
            Me.chkAllowCopying.TabIndex = 88
            Me.chkAllowCopying.Text = "Copy selected text to the clipboard"
            ' 
            ' chkAllowPasting
            ' 
            Me.chkAllowPasting.Location = New System.Drawing.Point(141, 145)
            Me.chkAllowPasting.Name = "chkAllowPasting"
            Me.chkAllowPasting.Size = New System.Drawing.Size(272, 26)
            Me.chkAllowPasting.TabIndex = 89
            Me.chkAllowPasting.Text = "Paste with right click or Shift+Insert"
            ' 
            ' AppearancePage
            ' 
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6F, 13F)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.BackColor = System.Drawing.Color.White
            Me.Controls.Add(Me.chkAllowPasting)
            Me.Controls.Add(Me.chkAllowCopying)
            Me.Controls.Add(Me.cbxCursorStyle)
            Me.Controls.Add(Me.lblCursorStyle)
            Me.Controls.Add(Me.cbxCursorColor)
            Me.Controls.Add(Me.lblCursorColor)
            Me.Controls.Add(Me.cbxBackColor)
            Me.Controls.Add(Me.lblBackColor)
            Me.Controls.Add(Me.cbxForeColor)
            Me.Controls.Add(Me.lblForeColor)
            Me.Name = "AppearancePage"
            Me.Size = New System.Drawing.Size(458, 290)
            Me.ResumeLayout(False)

        End Sub

#End Region

        Private lblForeColor As Label

        Private cbxForeColor As ComboBox

        Private lblBackColor As Label

        Private cbxBackColor As ComboBox

        Private lblCursorColor As Label

        Private cbxCursorColor As ComboBox

        Private lblCursorStyle As Label

        Private cbxCursorStyle As ComboBox

        Private chkAllowCopying As CheckBox

        Private chkAllowPasting As CheckBox
    End Class
End Namespace
