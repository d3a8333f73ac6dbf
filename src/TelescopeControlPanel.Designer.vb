<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TelescopeControlPanel
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
        ' The handle exists before Telescope sees the panel, so its BeginInvoke(TCPClose) is queued
        ' even when it comes before Application.Run.
        CreateHandle()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        Me.btnNorth = New System.Windows.Forms.Button()
        Me.btnSouth = New System.Windows.Forms.Button()
        Me.btnEast = New System.Windows.Forms.Button()
        Me.btnWest = New System.Windows.Forms.Button()
        Me.btnSet = New System.Windows.Forms.Button()
        Me.btnSlew = New System.Windows.Forms.Button()
        Me.btnDomeAlign = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnNorth
        '
        Me.btnNorth.Location = New System.Drawing.Point(70, 12)
        Me.btnNorth.Size = New System.Drawing.Size(50, 40)
        Me.btnNorth.Text = "N"
        '
        'btnSouth
        '
        Me.btnSouth.Location = New System.Drawing.Point(70, 104)
        Me.btnSouth.Size = New System.Drawing.Size(50, 40)
        Me.btnSouth.Text = "S"
        '
        'btnEast
        '
        Me.btnEast.Location = New System.Drawing.Point(14, 58)
        Me.btnEast.Size = New System.Drawing.Size(50, 40)
        Me.btnEast.Text = "E"
        '
        'btnWest
        '
        Me.btnWest.Location = New System.Drawing.Point(126, 58)
        Me.btnWest.Size = New System.Drawing.Size(50, 40)
        Me.btnWest.Text = "W"
        '
        'btnSet
        '
        Me.btnSet.Location = New System.Drawing.Point(14, 156)
        Me.btnSet.Size = New System.Drawing.Size(50, 25)
        Me.btnSet.Text = "Set"
        '
        'btnSlew
        '
        Me.btnSlew.Location = New System.Drawing.Point(70, 156)
        Me.btnSlew.Size = New System.Drawing.Size(50, 25)
        Me.btnSlew.Text = "Slew"
        '
        'btnDomeAlign
        '
        Me.btnDomeAlign.Location = New System.Drawing.Point(14, 190)
        Me.btnDomeAlign.Size = New System.Drawing.Size(162, 25)
        Me.btnDomeAlign.Text = "Dome align"
        '
        'TelescopeControlPanel
        '
        Me.ClientSize = New System.Drawing.Size(190, 227)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.btnNorth, Me.btnSouth, Me.btnEast, Me.btnWest, Me.btnSet, Me.btnSlew, Me.btnDomeAlign})
        Me.ControlBox = False 'only TCPClose closes the panel
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Text = "Compustar"
        Me.TopMost = True
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents btnNorth As System.Windows.Forms.Button
    Friend WithEvents btnSouth As System.Windows.Forms.Button
    Friend WithEvents btnEast As System.Windows.Forms.Button
    Friend WithEvents btnWest As System.Windows.Forms.Button
    Friend WithEvents btnSet As System.Windows.Forms.Button
    Friend WithEvents btnSlew As System.Windows.Forms.Button
    Friend WithEvents btnDomeAlign As System.Windows.Forms.Button
End Class
