''' <summary>
''' Edits Telescope's shared settings. OK copies the edited values back and returns DialogResult.OK;
''' Cancel leaves them as they were.
''' </summary>
Public Class SetupDialogForm

    ''' <summary>
    ''' True while the mount is connected: the port cannot change then.
    ''' </summary>
    Public Property IsConnected As Boolean

    Private Sub SetupDialogForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtComPort.Text = Telescope.comPort
        txtComPort.Enabled = Not IsConnected
        chkTrace.Checked = Telescope.traceState
        chkProgramDateTime.Checked = Telescope.ProgramDateTime
        chkShowRADEC.Checked = Telescope.ShowRADEC
        numGuideSpeed.Value = Telescope.GuideSpeed
        chkShowPanel.Checked = Telescope.ShowTelescopePanel
        chkShowDomeOptions.Checked = Telescope.ShowDomeOptions
        numCacheLife.Value = Telescope.CacheLife
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        Telescope.comPort = txtComPort.Text
        Telescope.traceState = chkTrace.Checked
        Telescope.ProgramDateTime = chkProgramDateTime.Checked
        Telescope.ShowRADEC = chkShowRADEC.Checked
        Telescope.GuideSpeed = numGuideSpeed.Value
        Telescope.ShowTelescopePanel = chkShowPanel.Checked
        Telescope.ShowDomeOptions = chkShowDomeOptions.Checked
        Telescope.CacheLife = numCacheLife.Value
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

End Class
