<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SetupDialogForm
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        Me.lblComPort = New System.Windows.Forms.Label()
        Me.txtComPort = New System.Windows.Forms.TextBox()
        Me.chkTrace = New System.Windows.Forms.CheckBox()
        Me.chkProgramDateTime = New System.Windows.Forms.CheckBox()
        Me.chkShowRADEC = New System.Windows.Forms.CheckBox()
        Me.lblGuideSpeed = New System.Windows.Forms.Label()
        Me.numGuideSpeed = New System.Windows.Forms.NumericUpDown()
        Me.chkShowPanel = New System.Windows.Forms.CheckBox()
        Me.chkShowDomeOptions = New System.Windows.Forms.CheckBox()
        Me.lblCacheLife = New System.Windows.Forms.Label()
        Me.numCacheLife = New System.Windows.Forms.NumericUpDown()
        Me.lblversion = New System.Windows.Forms.Label()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblComPort
        '
        Me.lblComPort.Location = New System.Drawing.Point(12, 15)
        Me.lblComPort.Size = New System.Drawing.Size(130, 20)
        Me.lblComPort.Text = "COM Port"
        '
        'txtComPort
        '
        Me.txtComPort.Location = New System.Drawing.Point(150, 12)
        Me.txtComPort.Size = New System.Drawing.Size(170, 20)
        '
        'chkTrace
        '
        Me.chkTrace.Location = New System.Drawing.Point(12, 42)
        Me.chkTrace.Size = New System.Drawing.Size(300, 20)
        Me.chkTrace.Text = "Trace on"
        '
        'chkProgramDateTime
        '
        Me.chkProgramDateTime.Location = New System.Drawing.Point(12, 66)
        Me.chkProgramDateTime.Size = New System.Drawing.Size(300, 20)
        Me.chkProgramDateTime.Text = "Set the mount's date and time on connect"
        '
        'chkShowRADEC
        '
        Me.chkShowRADEC.Location = New System.Drawing.Point(12, 90)
        Me.chkShowRADEC.Size = New System.Drawing.Size(300, 20)
        Me.chkShowRADEC.Text = "Show RA/Dec on the mount's display"
        '
        'lblGuideSpeed
        '
        Me.lblGuideSpeed.Location = New System.Drawing.Point(12, 119)
        Me.lblGuideSpeed.Size = New System.Drawing.Size(130, 20)
        Me.lblGuideSpeed.Text = "Guide speed"
        '
        'numGuideSpeed
        '
        Me.numGuideSpeed.Location = New System.Drawing.Point(150, 116)
        Me.numGuideSpeed.Maximum = 255
        Me.numGuideSpeed.Size = New System.Drawing.Size(80, 20)
        '
        'chkShowPanel
        '
        Me.chkShowPanel.Location = New System.Drawing.Point(12, 144)
        Me.chkShowPanel.Size = New System.Drawing.Size(300, 20)
        Me.chkShowPanel.Text = "Show the control panel"
        '
        'chkShowDomeOptions
        '
        Me.chkShowDomeOptions.Location = New System.Drawing.Point(12, 168)
        Me.chkShowDomeOptions.Size = New System.Drawing.Size(300, 20)
        Me.chkShowDomeOptions.Text = "Dome options"
        '
        'lblCacheLife
        '
        Me.lblCacheLife.Location = New System.Drawing.Point(12, 197)
        Me.lblCacheLife.Size = New System.Drawing.Size(130, 20)
        Me.lblCacheLife.Text = "Cache life (ms)"
        '
        'numCacheLife
        '
        Me.numCacheLife.Location = New System.Drawing.Point(150, 194)
        Me.numCacheLife.Maximum = 60000
        Me.numCacheLife.Size = New System.Drawing.Size(80, 20)
        '
        'lblversion
        '
        Me.lblversion.Location = New System.Drawing.Point(12, 230)
        Me.lblversion.Size = New System.Drawing.Size(310, 20)
        Me.lblversion.UseMnemonic = False
        '
        'OK_Button
        '
        Me.OK_Button.Location = New System.Drawing.Point(164, 258)
        Me.OK_Button.Size = New System.Drawing.Size(75, 25)
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Location = New System.Drawing.Point(245, 258)
        Me.Cancel_Button.Size = New System.Drawing.Size(75, 25)
        Me.Cancel_Button.Text = "Cancel"
        '
        'SetupDialogForm
        '
        Me.AcceptButton = Me.OK_Button
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(334, 295)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblComPort, Me.txtComPort, Me.chkTrace, Me.chkProgramDateTime, Me.chkShowRADEC, Me.lblGuideSpeed, Me.numGuideSpeed, Me.chkShowPanel, Me.chkShowDomeOptions, Me.lblCacheLife, Me.numCacheLife, Me.lblversion, Me.OK_Button, Me.Cancel_Button})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Compustar Setup"
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents lblComPort As System.Windows.Forms.Label
    Friend WithEvents txtComPort As System.Windows.Forms.TextBox
    Friend WithEvents chkTrace As System.Windows.Forms.CheckBox
    Friend WithEvents chkProgramDateTime As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowRADEC As System.Windows.Forms.CheckBox
    Friend WithEvents lblGuideSpeed As System.Windows.Forms.Label
    Friend WithEvents numGuideSpeed As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkShowPanel As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowDomeOptions As System.Windows.Forms.CheckBox
    Friend WithEvents lblCacheLife As System.Windows.Forms.Label
    Friend WithEvents numCacheLife As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblversion As System.Windows.Forms.Label
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
End Class
