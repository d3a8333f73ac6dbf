''' <summary>
''' The control panel, opened on connect when the settings ask for it, driven as a user would.
''' </summary>
Public Class ControlPanelTests
    Inherits DriverTest

    Private Shared Sub Mouse(ByVal B As Button, ByVal What As String)
        Dim Handler As Reflection.MethodInfo = GetType(Control).GetMethod("OnMouse" & What, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        B.Invoke(Sub() Handler.Invoke(B, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)}))
    End Sub

    <Fact>
    Sub PanelMovesTheMountSetsTheSpeedAlignsTheDomeAndClosesOnDisconnect()
        Setting("ShowPanel", True)
        Setting("ShowDomeOptions", True)
        Dim T As ITelescopeV3 = Connected()
        Dim Panel As TelescopeControlPanel = Nothing
        WaitUntil(Function()
                      Panel = OpenForm(Of TelescopeControlPanel)()
                      Return Panel IsNot Nothing
                  End Function)
        T.SyncToCoordinates(3, 10)

        ' Held down, the move is repeated; released, MM_OFF goes out five times and the timer stops.
        Mouse(Panel.btnNorth, "Down")
        Thread.Sleep(700)
        Mouse(Panel.btnNorth, "Up")
        Dim Dec As Double = T.Declination
        Assert.InRange(Dec, 10.1, 10.3)
        Assert.InRange(Sent(158), 3, 5) 'MM_UP
        Thread.Sleep(1500)
        Assert.Equal(5, Sent(152)) 'MM_OFF
        Assert.Equal(Dec, T.Declination)

        Panel.Invoke(Sub() Panel.btnSlew.PerformClick())
        Assert.Equal(CompustarProtocol.eSpeed.Slew, New CompustarProtocol().Speed)
        Panel.Invoke(Sub() Panel.btnDomeAlign.PerformClick())
        Assert.Equal(1, Sent(161))
        ' Clicked while this thread reads the position, each exchange keeps the line to itself.
        Dim Aligns As Tasks.Task = Tasks.Task.Run(Sub()
                                                      For I As Integer = 1 To 50
                                                          Panel.Invoke(Sub() Panel.btnDomeAlign.PerformClick())
                                                      Next
                                                  End Sub)
        While Not Aligns.IsCompleted
            Assert.Equal(Dec, T.Declination)
        End While
        Aligns.Wait()
        Assert.Equal(51, Sent(161))

        ' The setup dialog closes the panel while it is open and shows it again after.
        Dialog(T, Sub(F) F.OK_Button.PerformClick())
        WaitUntil(Function() OpenForm(Of TelescopeControlPanel)() IsNot Nothing AndAlso OpenForm(Of TelescopeControlPanel)() IsNot Panel)

        ' The user cannot close the panel; the disconnect does.
        Panel = OpenForm(Of TelescopeControlPanel)()
        Panel.Invoke(Sub() Panel.Close())
        Assert.True(Panel.Visible)
        T.Connected = False
        Assert.False(T.Connected)
        WaitUntil(Function() OpenForm(Of TelescopeControlPanel)() Is Nothing)
    End Sub
End Class
