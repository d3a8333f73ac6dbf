''' <summary>
''' Registration, setup, connection, identity, controller options and trace: the driver's own settings
''' and its link to the mount.
''' </summary>
Public Class ConnectionTests
    Inherits DriverTest

    <Fact>
    Sub RegisterAndUnregisterTheDriverInTheProfile()
        ' Registration adds the driver's entry to the test profile, and ProfileValue with an empty
        ' name reads that entry's default value, which holds the description.
        Telescope.RegisterASCOM(GetType(Telescope))
        Assert.Equal("GalriLor Compustar Telescope", ProfileValue(""))
        Telescope.UnregisterASCOM(GetType(Telescope))
        ' Once the entry is gone, GetValue returns the Nothing default that ProfileValue passes.
        Assert.Null(ProfileValue(""))
    End Sub

    <Fact>
    Sub SetupDialogShowsTheSettingsOkSavesThemCancelKeepsThem()
        Dim T As ITelescopeV3 = NewDriver()
        Dim Shown As String = Nothing
        ' Dialog blocks in SetupDialog on this thread while a helper thread finds the form and
        ' runs this answer on the form's own thread. Shown keeps the port as displayed before it
        ' is overwritten.
        Dialog(T, Sub(F)
                      Shown = F.txtComPort.Text
                      F.txtComPort.Text = "localhost:4999"
                      F.numGuideSpeed.Value = 200
                      F.OK_Button.PerformClick()
                  End Sub)
        ' The dialog shows the port that DriverTest wrote for this test's mount.
        Assert.Equal("localhost:" & Mount.Port, Shown)
        ' OK writes both edited values to the profile as strings.
        Assert.Equal("localhost:4999", ProfileValue("COM Port"))
        Assert.Equal("200", ProfileValue("GuideSpeed"))

        Dialog(T, Sub(F)
                      F.numGuideSpeed.Value = 10
                      F.Cancel_Button.PerformClick()
                  End Sub)
        ' GuideSpeed is read on the Telescope class itself, so the first OK's value outlives the
        ' dialog. Cancel must leave both it and the profile at 200, not 10.
        Assert.Equal(200, Telescope.GuideSpeed)
        Assert.Equal("200", ProfileValue("GuideSpeed"))
    End Sub

    <Fact>
    Sub SetupDialogWhileConnectedKeepsThePortAndResendsTheConfiguration()
        Dim T As ITelescopeV3 = Connected()
        Dim PortEditable As Boolean = True
        Dialog(T, Sub(F)
                      ' This is read on the form's thread. While connected, the port cannot be
                      ' edited, so the open link keeps its port.
                      PortEditable = F.txtComPort.Enabled
                      F.numGuideSpeed.Value = 200
                      F.OK_Button.PerformClick()
                  End Sub)
        Assert.False(PortEditable)
        Assert.Contains("command 140 200", MountOutput.ToString()) 'the new guide speed
        Assert.Equal(2, Sent(130)) 'the mount's clock, at connect and again after the dialog
        ' The driver reports the guide speed times GuideRateUnit: 200 gives about 0.0032769,
        ' compared to nine decimals.
        Assert.Equal(200 * GuideRateUnit, T.GuideRateDeclination, 9)

        ' The panel option, turned on since the connect and read by a new driver: no panel to close,
        ' one opens after the dialog and the disconnect closes it.
        Setting("ShowPanel", True)
        NewDriver()
        ' The dialog runs on a pool thread with a ten-second limit. If it waited for a panel that
        ' never opened, the test fails instead of hanging.
        Assert.True(Tasks.Task.Run(Sub() Dialog(T, Sub(F) F.Cancel_Button.PerformClick())).Wait(10000))
        WaitUntil(Function() OpenForm(Of TelescopeControlPanel)() IsNot Nothing)
        ' Disconnecting closes the panel that opened after the dialog.
        T.Connected = False
        WaitUntil(Function() OpenForm(Of TelescopeControlPanel)() Is Nothing)
    End Sub

    <Fact>
    Sub ConnectReadsTheMountSendsTheConfigurationAndDisconnectClosesThePort()
        Dim T As ITelescopeV3 = Connected()
        Assert.True(T.Connected)
        ' A fresh CompustarProtocol already sees the firmware version the mount announced, with
        ' "2.10" read as 210.
        Assert.Equal(210, New CompustarProtocol().Version)
        Assert.Equal(45.0, T.SiteLatitude)
        Assert.Equal(9.0, T.SiteLongitude)
        ' Each configuration command goes out exactly once per connect. Sent counts the mount's
        ' console lines for that code.
        For Each Code As Integer In {130, 131, 132, 140} 'clock, RA/Dec display, guide speed
            Assert.Equal(1, Sent(Code))
        Next
        T.Connected = False
        Assert.False(T.Connected)
        ' Once disconnected, position reads throw NotConnectedException.
        Assert.Throws(Of NotConnectedException)(Function() T.RightAscension)
        ' The mount serves one link at a time, so this only connects if the first one was closed.
        T.Connected = True
        Assert.Equal(45.0, T.SiteLatitude)
    End Sub

    <Fact>
    Sub DriversShareOneConnection()
        ' Both drivers use one shared link, and Connections counts the drivers that currently hold
        ' it.
        Dim A As ITelescopeV3 = Connected(), B As ITelescopeV3 = Connected()
        Dim P As New CompustarProtocol()
        Assert.Equal(2, P.Connections)
        A.Connected = False
        ' Disconnecting one driver only lowers the count.
        Assert.Equal(1, P.Connections)
        A.Connected = True 'counts again
        Assert.Equal(2, P.Connections)
        A.Connected = False
        ' B still works after A has left, so the link stays open while the count is above zero.
        B.SyncToCoordinates(1.5, 2)
        Assert.Equal(1.5, B.RightAscension, 4)
        B.Connected = False
        Assert.Equal(0, P.Connections)
    End Sub

    <Fact>
    Sub AWrongPortOrALostEchoFailsWithADriverException()
        ' Nothing listens on loopback port 1, so opening the line fails and the message says so.
        Setting("COM Port", "localhost:1")
        Dim T As ITelescopeV3 = NewDriver()
        Dim E As DriverException = Assert.Throws(Of DriverException)(Sub() T.Connected = True)
        Assert.Contains("cannot be opened", E.Message)
        ' A failed connect leaves the driver disconnected.
        Assert.False(T.Connected)

        ' A line that greets and then echoes nothing: the first command fails at once.
        Dim Silent As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Silent.Start()
        Setting("COM Port", "localhost:" & CType(Silent.LocalEndpoint, Net.IPEndPoint).Port)
        Tasks.Task.Run(Sub()
                           Dim Line As Net.Sockets.Socket = Silent.AcceptSocket()
                           Thread.Sleep(500) 'as the controller, after the driver has cleared its buffers
                           ' The greeting is sent once and never followed, so no command the
                           ' driver sends afterwards is echoed.
                           Line.Send(Text.Encoding.ASCII.GetBytes("PC2.10"))
                       End Sub)
        Dim Clock As Stopwatch = Stopwatch.StartNew()
        Assert.Throws(Of DriverException)(Sub() NewDriver().Connected = True)
        ' The two-second limit includes the 500 ms greeting delay, so the missing echo must be
        ' noticed at once rather than waited out.
        Assert.InRange(Clock.ElapsedMilliseconds, 0, 2000)
        Silent.Stop()
    End Sub

    <Fact>
    Sub IdentityCapabilitiesAndWhatIsNotImplemented()
        Dim T As ITelescopeV3 = NewDriver()
        Assert.Equal("GalriLor Compustar Telescope", T.Description)
        Assert.Equal("A&M Compustar", T.Name)
        Assert.Equal("A&M Compustar. Version: " & T.DriverVersion, T.DriverInfo)
        Assert.Equal(3, T.InterfaceVersion)
        ' VB's And and Or on Booleans evaluate every operand, so each capability property is read.
        Assert.True(T.CanSlewAsync And T.CanSync And T.CanPark And T.CanUnpark And T.CanPulseGuide And T.CanSetTracking)
        Assert.False(T.CanSlewAltAz Or T.CanSetPark Or T.CanFindHome Or T.CanMoveAxis(TelescopeAxes.axisPrimary))
        Assert.Equal(AlignmentModes.algPolar, T.AlignmentMode)
        Assert.Equal(EquatorialCoordinateType.equJ2000, T.EquatorialSystem)
        ' No axis rates are offered, matching CanMoveAxis being False.
        Assert.Equal(0, T.AxisRates(TelescopeAxes.axisPrimary).Count)
        Assert.Empty(T.SupportedActions)
        ' 3 lies outside the three TelescopeAxes values, so it is refused instead of answered with
        ' False.
        Assert.Throws(Of InvalidValueException)(Function() T.CanMoveAxis(CType(3, TelescopeAxes)))
        Assert.Throws(Of PropertyNotImplementedException)(Function() T.ApertureArea)
        Assert.Throws(Of MethodNotImplementedException)(Sub() T.SlewToAltAz(0, 0))
        Assert.Throws(Of MethodNotImplementedException)(Sub() T.CommandBlind("x"))
        Assert.Throws(Of ActionNotImplementedException)(Function() T.Action("x", ""))
    End Sub

    <Fact>
    Sub OptionBitsAreKeptByTheMount()
        Dim T As ITelescopeV3 = Connected()
        Dim P As New CompustarProtocol()
        ' The indexed property takes an option group and a bit number. The reconnect below shows
        ' that each write reaches the mount.
        P(CompustarProtocol.eOptions.Option8, 3) = True
        P(CompustarProtocol.eOptions.Option9, 0) = True
        ' Setting and then clearing Option9 bit 0 checks that clearing also reaches the mount.
        P(CompustarProtocol.eOptions.Option9, 0) = False
        T.Connected = False
        T.Connected = True 'read back from the mount
        Assert.True(P(CompustarProtocol.eOptions.Option8, 3))
        ' A neighbouring bit of the same group stays clear, so only the addressed bit changed.
        Assert.False(P(CompustarProtocol.eOptions.Option8, 2))
        Assert.False(P(CompustarProtocol.eOptions.Option9, 0))
        ' Bit 3 of the Option group is separate from bit 3 of Option8.
        Assert.False(P(CompustarProtocol.eOptions.Option, 3))
        ' Bit 8 is refused, while bits 0, 2 and 3 are accepted.
        Assert.Throws(Of InvalidValueException)(Sub() P(CompustarProtocol.eOptions.Option, 8) = True)
    End Sub

    <Fact>
    Sub FirmwareUpTo180RefusesTheNewerCommands()
        ' A 1.80 mount replaces the one DriverTest started, and the COM Port setting is rewritten
        ' so the next connect reaches it.
        StartMount("1.80")
        ' The panel option is on, yet the final dialog check shows that no panel opens with this
        ' firmware.
        Setting("ShowPanel", True)
        Dim T As ITelescopeV3 = Connected()
        Dim P As New CompustarProtocol()
        ' "1.80" is read as 180.
        Assert.Equal(180, P.Version)
        ' Each newer feature is refused up front with PropertyNotImplementedException, through the
        ' driver and the protocol object alike.
        Assert.Throws(Of PropertyNotImplementedException)(Function() T.TrackingRate)
        Assert.Throws(Of PropertyNotImplementedException)(Sub() T.TrackingRate = DriveRates.driveSidereal)
        Assert.Throws(Of PropertyNotImplementedException)(Function() T.SideOfPier)
        Assert.Throws(Of PropertyNotImplementedException)(Function() P.Speed)
        Assert.Throws(Of PropertyNotImplementedException)(Function() P(CompustarProtocol.eOptions.Option8, 1))
        Assert.Throws(Of PropertyNotImplementedException)(Sub() P.ManualMove(CompustarProtocol.eDirection.North, True))
        ' No panel was opened, so the setup dialog has none to close.
        Assert.True(Tasks.Task.Run(Sub() Dialog(T, Sub(F) F.Cancel_Button.PerformClick())).Wait(10000))
    End Sub

    <Fact>
    Sub TraceOnWritesTheLog()
        ' The setting is stored as the string True, like every value Setting writes.
        Setting("Trace Level", True)
        Dim T As ITelescopeV3 = Connected()
        ' ASCOM_DIR points at the temporary folder DriverTest chose, so the log is written there.
        Dim Logs As String = IO.Path.Combine(Environment.GetEnvironmentVariable("ASCOM_DIR"), "Logs")
        ' Every log file is read and joined, because the test does not fix a file name.
        Assert.Contains("Connecting to port localhost:" & Mount.Port, String.Concat(IO.Directory.GetFiles(Logs).Select(AddressOf IO.File.ReadAllText)))
    End Sub
End Class
