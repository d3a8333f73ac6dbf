''' <summary>
''' The mount's hand control on screen: a direction button held down moves the mount that way until
''' it is released; Set and Slew choose the speed of those moves; Dome align asks the mount to show
''' its dome alignment again.
''' </summary>
Public Class TelescopeControlPanel

    Private Protocol As CompustarProtocol
    Private bClosing As Boolean 'True once TCPClose is called

    ''' <summary>
    ''' Called on the panel's thread before Application.Run shows it.
    ''' </summary>
    Public Sub TCPShowThread(ByVal Drv As CompustarProtocol, ByVal DomeOptions As Boolean)
        Protocol = Drv
        btnNorth.Tag = CompustarProtocol.eDirection.North
        btnSouth.Tag = CompustarProtocol.eDirection.South
        btnEast.Tag = CompustarProtocol.eDirection.East
        btnWest.Tag = CompustarProtocol.eDirection.West
        btnDomeAlign.Visible = DomeOptions
    End Sub

    Public Sub TCPClose()
        bClosing = True
        Close()
    End Sub

    Private Sub TelescopeControlPanel_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Telescope keeps the panel until a disconnect: the user cannot close it.
        e.Cancel = e.CloseReason = CloseReason.UserClosing AndAlso Not bClosing
    End Sub

    Private Sub Direction_MouseDown(sender As Object, e As MouseEventArgs) Handles btnNorth.MouseDown, btnSouth.MouseDown, btnEast.MouseDown, btnWest.MouseDown
        Protocol.ManualMove(sender.Tag, True)
    End Sub

    Private Sub Direction_MouseUp(sender As Object, e As MouseEventArgs) Handles btnNorth.MouseUp, btnSouth.MouseUp, btnEast.MouseUp, btnWest.MouseUp
        Protocol.ManualMove(sender.Tag, False)
    End Sub

    Private Sub btnSet_Click(sender As Object, e As EventArgs) Handles btnSet.Click
        Protocol.Speed = CompustarProtocol.eSpeed.Set
    End Sub

    Private Sub btnSlew_Click(sender As Object, e As EventArgs) Handles btnSlew.Click
        Protocol.Speed = CompustarProtocol.eSpeed.Slew
    End Sub

    Private Sub btnDomeAlign_Click(sender As Object, e As EventArgs) Handles btnDomeAlign.Click
        Protocol.ForceDomeAlign()
    End Sub

End Class
