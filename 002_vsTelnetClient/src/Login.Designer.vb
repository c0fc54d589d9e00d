<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Login
    Inherits DevComponents.DotNetBar.Metro.MetroForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.txtServer = New System.Windows.Forms.TextBox()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.lblProxyType = New System.Windows.Forms.Label()
        Me.cbxProxyType = New System.Windows.Forms.ComboBox()
        Me.lblProxyServer = New System.Windows.Forms.Label()
        Me.txtProxyServer = New System.Windows.Forms.TextBox()
        Me.lblProxyPort = New System.Windows.Forms.Label()
        Me.txtProxyPort = New System.Windows.Forms.TextBox()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.lblDomain = New System.Windows.Forms.Label()
        Me.txtDomain = New System.Windows.Forms.TextBox()
        Me.btnOK = New DevComponents.DotNetBar.ButtonX()
        Me.btnCancel = New DevComponents.DotNetBar.ButtonX()
        Me.SuspendLayout()
        '
        'lblServer
        '
        Me.lblServer.Location = New System.Drawing.Point(12, 17)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(90, 13)
        Me.lblServer.Text = "Server:"
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(110, 14)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(220, 21)
        Me.txtServer.TabIndex = 0
        '
        'lblPort
        '
        Me.lblPort.Location = New System.Drawing.Point(12, 44)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(90, 13)
        Me.lblPort.Text = "Port:"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(110, 41)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(220, 21)
        Me.txtPort.TabIndex = 1
        '
        'lblProxyType
        '
        Me.lblProxyType.Location = New System.Drawing.Point(12, 71)
        Me.lblProxyType.Name = "lblProxyType"
        Me.lblProxyType.Size = New System.Drawing.Size(90, 13)
        Me.lblProxyType.Text = "Proxy Type:"
        '
        'cbxProxyType
        '
        Me.cbxProxyType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxProxyType.Items.AddRange(New Object() {"None", "SOCKS4", "SOCKS5", "HTTP CONNECT"})
        Me.cbxProxyType.Location = New System.Drawing.Point(110, 68)
        Me.cbxProxyType.Name = "cbxProxyType"
        Me.cbxProxyType.Size = New System.Drawing.Size(220, 21)
        Me.cbxProxyType.TabIndex = 2
        '
        'lblProxyServer
        '
        Me.lblProxyServer.Location = New System.Drawing.Point(12, 98)
        Me.lblProxyServer.Name = "lblProxyServer"
        Me.lblProxyServer.Size = New System.Drawing.Size(90, 13)
        Me.lblProxyServer.Text = "Proxy Server:"
        '
        'txtProxyServer
        '
        Me.txtProxyServer.Location = New System.Drawing.Point(110, 95)
        Me.txtProxyServer.Name = "txtProxyServer"
        Me.txtProxyServer.Size = New System.Drawing.Size(220, 21)
        Me.txtProxyServer.TabIndex = 3
        '
        'lblProxyPort
        '
        Me.lblProxyPort.Location = New System.Drawing.Point(12, 125)
        Me.lblProxyPort.Name = "lblProxyPort"
        Me.lblProxyPort.Size = New System.Drawing.Size(90, 13)
        Me.lblProxyPort.Text = "Proxy Port:"
        '
        'txtProxyPort
        '
        Me.txtProxyPort.Location = New System.Drawing.Point(110, 122)
        Me.txtProxyPort.Name = "txtProxyPort"
        Me.txtProxyPort.Size = New System.Drawing.Size(220, 21)
        Me.txtProxyPort.TabIndex = 4
        '
        'lblUser
        '
        Me.lblUser.Location = New System.Drawing.Point(12, 152)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(90, 13)
        Me.lblUser.Text = "User:"
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(110, 149)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(220, 21)
        Me.txtUser.TabIndex = 5
        '
        'lblPassword
        '
        Me.lblPassword.Location = New System.Drawing.Point(12, 179)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(90, 13)
        Me.lblPassword.Text = "Password:"
        '
        'txtPassword
        '
        Me.txtPassword.UseSystemPasswordChar = True
        Me.txtPassword.Location = New System.Drawing.Point(110, 176)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(220, 21)
        Me.txtPassword.TabIndex = 6
        '
        'lblDomain
        '
        Me.lblDomain.Location = New System.Drawing.Point(12, 206)
        Me.lblDomain.Name = "lblDomain"
        Me.lblDomain.Size = New System.Drawing.Size(90, 13)
        Me.lblDomain.Text = "Domain:"
        '
        'txtDomain
        '
        Me.txtDomain.Location = New System.Drawing.Point(110, 203)
        Me.txtDomain.Name = "txtDomain"
        Me.txtDomain.Size = New System.Drawing.Size(220, 21)
        Me.txtDomain.TabIndex = 7
        '
        'btnOK
        '
        Me.btnOK.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnOK.Location = New System.Drawing.Point(174, 236)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btnOK.TabIndex = 8
        Me.btnOK.Text = "ok"
        '
        'btnCancel
        '
        Me.btnCancel.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(255, 236)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "cancel"
        '
        'Login
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(344, 271)
        Me.Controls.Add(Me.lblServer)
        Me.Controls.Add(Me.txtServer)
        Me.Controls.Add(Me.lblPort)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.lblProxyType)
        Me.Controls.Add(Me.cbxProxyType)
        Me.Controls.Add(Me.lblProxyServer)
        Me.Controls.Add(Me.txtProxyServer)
        Me.Controls.Add(Me.lblProxyPort)
        Me.Controls.Add(Me.txtProxyPort)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.txtUser)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblDomain)
        Me.Controls.Add(Me.txtDomain)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Login"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "MetroForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblServer As System.Windows.Forms.Label
    Friend WithEvents txtServer As System.Windows.Forms.TextBox
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents lblProxyType As System.Windows.Forms.Label
    Friend WithEvents cbxProxyType As System.Windows.Forms.ComboBox
    Friend WithEvents lblProxyServer As System.Windows.Forms.Label
    Friend WithEvents txtProxyServer As System.Windows.Forms.TextBox
    Friend WithEvents lblProxyPort As System.Windows.Forms.Label
    Friend WithEvents txtProxyPort As System.Windows.Forms.TextBox
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblDomain As System.Windows.Forms.Label
    Friend WithEvents txtDomain As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnCancel As DevComponents.DotNetBar.ButtonX
End Class
