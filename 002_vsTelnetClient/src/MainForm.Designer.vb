<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits DevComponents.DotNetBar.Metro.MetroForm

#Region " Windows Form Designer generated code "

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.saveAniDialog = New System.Windows.Forms.SaveFileDialog()
        Me.saveScreenDialog = New System.Windows.Forms.SaveFileDialog()
        Me.toolStripStatusLabel = New DevComponents.DotNetBar.LabelX()
        Me.toolbar = New DevComponents.DotNetBar.Metro.MetroToolbar()
        Me.tsbLogin = New DevComponents.DotNetBar.ButtonItem()
        Me.tsbLogout = New DevComponents.DotNetBar.ButtonItem()
        Me.tsbSettings = New DevComponents.DotNetBar.ButtonItem()
        Me.tsbStart = New DevComponents.DotNetBar.ButtonItem()
        Me.tsbStop = New DevComponents.DotNetBar.ButtonItem()
        Me.tsbCapture = New DevComponents.DotNetBar.ButtonItem()
        Me.tc = New ComponentPro.Net.Terminal.TelnetTerminalControl()
        Me.SuspendLayout()
        '
        'saveAniDialog
        '
        Me.saveAniDialog.DefaultExt = "ans"
        Me.saveAniDialog.Filter = "Ansi file (*.ans;*.ansi)|*.ans;*.ansi|All files (*.*)|*.*"
        Me.saveAniDialog.OverwritePrompt = False
        '
        'saveScreenDialog
        '
        Me.saveScreenDialog.Filter = resources.GetString("saveScreenDialog.Filter")
        Me.saveScreenDialog.RestoreDirectory = True
        '
        'toolStripStatusLabel
        '
        Me.toolStripStatusLabel.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.toolStripStatusLabel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.toolStripStatusLabel.Location = New System.Drawing.Point(0, 594)
        Me.toolStripStatusLabel.Name = "toolStripStatusLabel"
        Me.toolStripStatusLabel.Size = New System.Drawing.Size(921, 21)
        Me.toolStripStatusLabel.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.toolStripStatusLabel.TabIndex = 1
        Me.toolStripStatusLabel.Text = "READY"
        '
        'toolbar
        '
        Me.toolbar.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.toolbar.ContainerControlProcessDialogKey = True
        Me.toolbar.Dock = System.Windows.Forms.DockStyle.Top
        Me.toolbar.Font = New System.Drawing.Font("Segoe UI", 10.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.toolbar.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.tsbLogin, Me.tsbLogout, Me.tsbSettings, Me.tsbStart, Me.tsbStop, Me.tsbCapture})
        Me.toolbar.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.toolbar.Location = New System.Drawing.Point(0, 0)
        Me.toolbar.Name = "toolbar"
        Me.toolbar.Size = New System.Drawing.Size(921, 89)
        Me.toolbar.TabIndex = 2
        Me.toolbar.Text = "MetroToolbar1"
        '
        'tsbLogin
        '
        Me.tsbLogin.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.tsbLogin.FixedSize = New System.Drawing.Size(100, 60)
        Me.tsbLogin.ForeColor = System.Drawing.Color.Black
        Me.tsbLogin.HotFontUnderline = True
        Me.tsbLogin.Image = My.Resources.Resources._Private
        Me.tsbLogin.Name = "tsbLogin"
        Me.tsbLogin.Stretch = True
        Me.tsbLogin.Text = "Connect"
        '
        'tsbLogout
        '
        Me.tsbLogout.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.tsbLogout.FixedSize = New System.Drawing.Size(100, 60)
        Me.tsbLogout.Image = My.Resources.Resources._Public
        Me.tsbLogout.Name = "tsbLogout"
        Me.tsbLogout.Text = "Logout"
        Me.tsbLogout.Visible = False
        '
        'tsbSettings
        '
        Me.tsbSettings.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.tsbSettings.FixedSize = New System.Drawing.Size(90, 60)
        Me.tsbSettings.Image = My.Resources.Resources.CP30
        Me.tsbSettings.Name = "tsbSettings"
        Me.tsbSettings.Text = "Settings"
        '
        'tsbStart
        '
        Me.tsbStart.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.tsbStart.FixedSize = New System.Drawing.Size(90, 60)
        Me.tsbStart.Image = My.Resources.Resources.Alert06
        Me.tsbStart.Name = "tsbStart"
        Me.tsbStart.Text = "Start"
        '
        'tsbStop
        '
        Me.tsbStop.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.tsbStop.FixedSize = New System.Drawing.Size(90, 60)
        Me.tsbStop.Image = My.Resources.Resources.Alert14
        Me.tsbStop.Name = "tsbStop"
        Me.tsbStop.Text = "Stop"
        '
        'tsbCapture
        '
        Me.tsbCapture.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.tsbCapture.FixedSize = New System.Drawing.Size(90, 60)
        Me.tsbCapture.Image = My.Resources.Resources.HD32
        Me.tsbCapture.Name = "tsbCapture"
        Me.tsbCapture.Text = "Capture"
        '
        'tc
        '
        Me.tc.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tc.BackColor = System.Drawing.Color.Magenta
        Me.tc.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tc.CursorMouse = System.Windows.Forms.Cursors.Arrow
        Me.tc.CursorText = System.Windows.Forms.Cursors.IBeam
        Me.tc.Location = New System.Drawing.Point(0, 62)
        Me.tc.Name = "tc"
        Me.tc.NewLineType = ComponentPro.Net.Terminal.TerminalNewLineType.Carriage
        Me.tc.Size = New System.Drawing.Size(921, 532)
        Me.tc.SynchronizingObject = Me
        Me.tc.TabIndex = 3
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(921, 615)
        Me.Controls.Add(Me.tc)
        Me.Controls.Add(Me.toolbar)
        Me.Controls.Add(Me.toolStripStatusLabel)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MetroForm"
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents saveAniDialog As System.Windows.Forms.SaveFileDialog
    Private WithEvents saveScreenDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents toolStripStatusLabel As DevComponents.DotNetBar.LabelX
    Friend WithEvents toolbar As DevComponents.DotNetBar.Metro.MetroToolbar
    Friend WithEvents tsbLogin As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tsbLogout As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tsbSettings As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tsbStart As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tsbStop As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tsbCapture As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tc As ComponentPro.Net.Terminal.TelnetTerminalControl

#End Region

End Class
