' Exposes a mount on a configured COM port to ASCOM clients by implementing ITelescopeV3 on top of
' a per-instance protocol object that does the actual mount communication. Settings live in shared
' fields. The constructor loads them from the ASCOM Profile store, and the setup dialog saves
' them, so every instance sees the same configuration. Connecting opens the port, may start a
' control panel on its own STA thread, and pushes date, display and guide settings to the mount.
' Most members then call CheckConnected and forward to the protocol object, while altitude,
' azimuth and sidereal time are computed locally from the mount's coordinates, site and clock.
Imports System.Runtime.InteropServices
Imports System.Threading


Imports ASCOM
Imports ASCOM.Utilities
Imports ASCOM.DeviceInterface
''' <summary>
''' ASCOM Telescope driver for Compustar.
'''
''' The ASCOM driver interface declares the properties, methods and behaviours that the client expects
''' the driver to expose for a telescope. There are also a number of constants that help the client to
''' interpret the return values.
'''
''' The comments in this driver outline the semantics that a client may expect of this driver. Note that
''' there are several aspects of the interface behaviour that a client will control and that the
''' driver must fit in with, including:
''' <list type="number">
''' <item><description>The method in which a client connects to the driver, and hence the usage of the <see cref="ITelescope.Connected"/> property.</description></item>
''' <item><description>The fact that a client may "own" the driver object at any one time. Therefore, variables used by the
''' driver class should not be initialised when the object is created (often done in the class constructor). Doing so would
''' cause problems when the ASCOM client editor or any other "well-behaved" client calls this driver.</description></item>
''' </list>
''' The comments in this driver are based upon the description of the Telescopes in the
''' <a href="https://ascom-standards.org/Help/ScopeSpec.pdf" target="_blank">Telescope interface specification</a>.
''' </summary>
<Guid("3fd57155-ffb4-45c0-bb64-2c7a39c62f46")>
<ClassInterface(ClassInterfaceType.None)>
Public Class Telescope
    Implements ITelescopeV3

    ''' <summary>
    ''' Key under which the driver is registered and its settings are stored in the Profile. Every
    ''' Profile read, write and registration call uses it.
    ''' </summary>
    Friend Shared driverID As String = "ASCOM.Compustar.Telescope"

    ''' <summary>
    ''' Description passed to Profile.Register and returned by the Description property.
    ''' </summary>
    Private Shared driverDescription As String = "GalriLor Compustar Telescope"

    ''' <summary>
    ''' Shared by all instances; ReadProfile sets it (default COM1), and it is passed to Connect
    ''' when Connected becomes True.
    ''' </summary>
    Friend Shared comPort As String ' COM port name (if required)
    ''' <summary>
    ''' Each ...ProfileName field is a value name inside the driverID profile entry and pairs with a
    ''' shared setting read in ReadProfile and written in WriteProfile.
    ''' </summary>
    Friend Shared comPortProfileName As String = "COM Port" 'Constants used for Profile persistence
  Friend Shared traceStateProfileName As String = "Trace Level"
  Friend Shared comPortDefault As String = "COM1"
  Friend Shared traceStateDefault As String = "False"
  Friend Shared ProgramDateTimeProfileName As String = "ProgramDateTime"
  ''' <summary>
  ''' When True, ConfigCompustar copies the PC's UTC clock to the mount on connect.
  ''' </summary>
  Friend Shared ProgramDateTime As Boolean
    Friend Shared ShowRADECProfileName As String = "ShowRADEC"
    ''' <summary>
    ''' Sent to the mount's ShowRaDec by ConfigCompustar.
    ''' </summary>
    Friend Shared ShowRADEC As Boolean
    Friend Shared GuideSpeedProfileName As String = "GuideSpeed"
    ''' <summary>
    ''' Raw guide speed byte (default 128) sent to the mount by ConfigCompustar; the GuideRate
    ''' properties convert the mount's value with RateDegSec.
    ''' </summary>
    Friend Shared GuideSpeed As Byte
    Friend Shared ShowPanelProfileName As String = "ShowPanel"
    Friend Shared ShowDomeOptionsProfileName As String = "ShowDomeOptions"
  ''' <summary>
  ''' ShowTelescopePanel decides whether the panel is opened or closed on connect, disconnect and
  ''' setup; ShowDomeOptions is handed to the panel when it is created.
  ''' </summary>
  Friend Shared ShowTelescopePanel As Boolean
  Friend Shared ShowDomeOptions As Boolean
  Friend Shared CacheLifeProfileName As String = "CacheLife"
  ''' <summary>
  ''' Copied into CompustarProtocol.CacheLife before each connect and after the setup dialog is
  ''' accepted; default 200.
  ''' </summary>
  Friend Shared CacheLife As Integer
  ''' <summary>
  ''' Passed to Connect; ReadProfile does not load or write it.
  ''' </summary>
  Friend Shared ShowErrorsOnConnect As Boolean

    ''' <summary>
    ''' Read from the profile before TL is created, so the constructor can enable logging from its
    ''' first message.
    ''' </summary>
    Friend Shared traceState As Boolean
    ''' <summary>
    ''' Per-instance flag tested by CheckConnected; it is set only by this instance's Connected
    ''' setter, apart from the protocol object's own connection count.
    ''' </summary>
    Private connectedState As Boolean ' Connected state holder
    Private utilities As ASCOM.Utilities.Util 'Utility object
    Private TL As ASCOM.Utilities.TraceLogger 'Trace Logger object
    ''' <summary>
    ''' NaN marks a target that has never been set; the Target getters throw until a value is
    ''' stored.
    ''' </summary>
    Private lTargetDeclination As Double = Double.NaN 'Target declination(degrees)
    Private lTargetRightAscension As Double = Double.NaN 'Target right ascension(hours)

    ''' <summary>
    ''' Park state from the last Park call or AtPark read; PulseGuide and SlewToCoordinatesAsync
    ''' test it without querying the mount.
    ''' </summary>
    Private LocalAtPark As Boolean = False

    ''' <summary>
    ''' Shared across instances so only one setup dialog exists at a time; Connected also skips
    ''' panel handling while it is True. Guarded by SemSetupDialogSync.
    ''' </summary>
    Private Shared bSetupDialogShown As Boolean

    '
    ' Constructor - Must be public for COM registration!
    '
    Private Compustar As New CompustarProtocol 'Common protocol interface
    Private Shared SemSetupDialogSync As Object = New Object 'Sync object
    ''' <summary>
    ''' Single panel shared by all instances, assigned on its own UI thread by TCPCreationThread.
    ''' </summary>
    Private Shared TCP As TelescopeControlPanel = Nothing
  ''' <summary>
  ''' Scale between the mount's guide-speed byte and degrees per second: byte 128 gives 128 ×
  ''' 1.6384531590413945E-05 ≈ 0.0020972 deg/s.
  ''' </summary>
  Private Const RateDegSec As Double = 1.6384531590413945E-05 'Converts to Deg\Sec
  ''' <summary>
  ''' Serialises iShowTCP and iCloseTCP on this instance.
  ''' </summary>
  Private gTCPSync As New Object 'Critic region sync object
    ''' <summary>
    ''' Thread running the panel's message loop; iCloseTCP joins it before clearing it.
    ''' </summary>
    Private gTCPThread As Threading.Thread 'Telescope Control Panel thread

    Private Sub Mylog(msg As String)
    End Sub

    ''' <summary>
    ''' ReadProfile runs before the logger is built so traceState is known when TL.Enabled is set.
    ''' No connection is made here; the client opens one through Connected.
    ''' </summary>
    Public Sub New()
        Mylog("New")
        ReadProfile() ' Read device configuration from the ASCOM Profile store

    TL = New ASCOM.Utilities.TraceLogger("", "Compustar")
    TL.Enabled = traceState
    TL.LogMessage("Telescope", "Starting initialisation")

    connectedState = False ' Initialise connected to false
    utilities = New ASCOM.Utilities.Util() 'Initialise util object


    TL.LogMessage("Telescope", "Initialisation Completed")

  End Sub

    '
    ' PUBLIC COM INTERFACE ITelescopeV3 IMPLEMENTATION
    '

#Region "Common properties and methods"
    ''' <summary>
    ''' Displays the Setup Dialog form.
    ''' If the user clicks the OK button to dismiss the form, then
    ''' the new settings are saved, otherwise the old values are reloaded.
    ''' THIS IS THE ONLY PLACE WHERE SHOWING USER INTERFACE IS ALLOWED!
    ''' </summary>
    Public Sub SetupDialog() Implements ITelescopeV3.SetupDialog
        ' Captured before the dialog opens, so the steps after the dialog follow the connection
        ' state at entry.
        Dim bConnected As Boolean = Compustar.Connections > 0
        Dim bCanGo As Boolean
        ' Test-and-set under the lock so two callers cannot both pass into the dialog.
        SyncLock SemSetupDialogSync
            If bSetupDialogShown Then
                bCanGo = False
            Else
                bCanGo = True
                bSetupDialogShown = True
            End If
        End SyncLock
        If bCanGo Then
            ' don't permit another user to change the setup while the setup dialog is being shown
            Using F As SetupDialogForm = New SetupDialogForm()
                F.IsConnected = bConnected
                F.lblversion.Text = DriverInfo 'Set Version message
                ' TCP is cleared after closing so that iShowTCP below, which only starts a panel
                ' when TCP is Nothing, creates a fresh one. Only a panel that was started is closed.
                If ShowTelescopePanel And Not TCP Is Nothing And bConnected Then
                    'Telescope panel May be visible->close it
                    iCloseTCP()
                    TCP = Nothing
                End If
                ' Modal; this call blocks until the user closes the form.
                Dim r As DialogResult = F.ShowDialog 'Show setup dialog
                If r = DialogResult.OK Then ' now persist changes
                    WriteProfile()
                    ' Brings the protocol object's cache lifetime in step with the saved value
                    ' without reconnecting.
                    CompustarProtocol.CacheLife = CacheLife
        End If
                ' Runs whether the dialog returned OK or not: the panel is reopened and the
                ' current shared settings are resent to the mount.
                If bConnected Then 'Already Connected
                    If ShowTelescopePanel And Compustar.Version > 180 Then
                        'Telescope panel should be visible, so show it
                        iShowTCP()
                    End If
                    'Config Mount firmvare
                    ConfigCompustar(True)
                    Compustar.SetInitDone()
                  End If
              End Using
            SyncLock SemSetupDialogSync
                ' Cleared only after the dialog and panel handling finish, so Connected leaves the
                ' panel alone for that whole time.
                bSetupDialogShown = False 'Enable II call
            End SyncLock
        Else
            ' A second caller gets a message box instead of waiting for the first dialog to close.
            MsgBox("Setup dialog is already shown!", MsgBoxStyle.Information)
        End If
  End Sub

  Public ReadOnly Property SupportedActions() As ArrayList Implements ITelescopeV3.SupportedActions
    Get
      ' A new empty list on each call, consistent with Action, which rejects every name.
      TL.LogMessage("SupportedActions Get", "Returning empty arraylist")
      Return New ArrayList()
    End Get
  End Property

  Public Function Action(ByVal ActionName As String, ByVal ActionParameters As String) As String Implements ITelescopeV3.Action
    Throw New ActionNotImplementedException("Action " & ActionName & " is not supported by this driver")
  End Function

  Public Sub CommandBlind(ByVal Command As String, Optional Raw As Boolean = False) Implements ITelescopeV3.CommandBlind
    Throw New MethodNotImplementedException("CommandBlind")
  End Sub

  Public Function CommandBool(ByVal Command As String, Optional Raw As Boolean = False) As Boolean Implements ITelescopeV3.CommandBool
    Throw New MethodNotImplementedException("CommandBool")
  End Function

  Public Function CommandString(ByVal Command As String, Optional Raw As Boolean = False) As String Implements ITelescopeV3.CommandString
    Throw New MethodNotImplementedException("CommandString")
  End Function

  Public Property Connected() As Boolean Implements ITelescopeV3.Connected
    Get
      ' Reports only this instance's flag and does not query the port.
      TL.LogMessage("Connected Get", IsConnected.ToString())
      Return IsConnected
    End Get
    Set(ByVal value As Boolean)
            ' Setting the current value returns at once, so repeated connects or disconnects have
            ' no side effects.
            Mylog("Richiesta dis/connessione")
      TL.LogMessage("Connected Set", value.ToString())
            If value = IsConnected Then
                Mylog("gia' connesso")
                Exit Property 'already connected or disconnected
            End If
            Mylog("dis/connetto")
            If value Then
        TL.LogMessage("Connected Set", "Connecting to port " + comPort)
        ' CacheLife must reach the protocol object before Connect so the new session uses the
        ' configured lifetime.
        CompustarProtocol.CacheLife = CacheLife
        Compustar.Connect(comPort, ShowErrorsOnConnect)
        ' Must be True before ConfigCompustar, whose UTCDate write calls CheckConnected and would
        ' otherwise throw NotConnectedException.
        connectedState = True 'Connect Physically to To mount
        ' The panel starts only when the protocol object reports exactly one connection and a
        ' Version above 180, and no setup dialog is open.
        If ShowTelescopePanel And Compustar.Version > 180 And Compustar.Connections = 1 And Not bSetupDialogShown Then
          'Telescope panel should be visible, so show it
          iShowTCP()
        End If
        'Config Mount firmware
        ConfigCompustar(True)
        ' Called only after the settings have been pushed by ConfigCompustar.
        Compustar.SetInitDone()
        Else
        ' The panel is closed only while the protocol object reports exactly one connection, and
        ' before Disconnect is called.
        If ShowTelescopePanel And Not TCP Is Nothing And Compustar.Connections = 1 And Not bSetupDialogShown Then
          'Opposite to connect
          iCloseTCP()
        End If
        TL.LogMessage("Connected Set", "Disconnecting from port " + comPort)
        connectedState = False 'Disconnect from mount
        Compustar.Disconnect()
      End If
    End Set
  End Property

  Public ReadOnly Property Description As String Implements ITelescopeV3.Description
    Get
      ' this pattern seems to be needed to allow a public property to return a private field
      Dim d As String = driverDescription
      TL.LogMessage("Description Get", d)
      Return d
    End Get
  End Property

  Public ReadOnly Property DriverInfo As String Implements ITelescopeV3.DriverInfo
    Get
      Dim m_version As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
      Dim s_driverInfo As String = "A&M Compustar. Version: " + m_version.Major.ToString() + "." + m_version.Minor.ToString()
      TL.LogMessage("DriverInfo Get", s_driverInfo)
      Return s_driverInfo
    End Get
  End Property

  Public ReadOnly Property DriverVersion() As String Implements ITelescopeV3.DriverVersion
    Get
      ' Get our own assembly and report its version number
      TL.LogMessage("DriverVersion Get", System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(2))
      ' ToString(2) likewise keeps two components, e.g. "1.2".
      Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(2)
    End Get
  End Property

  Public ReadOnly Property InterfaceVersion() As Short Implements ITelescopeV3.InterfaceVersion
    Get
      TL.LogMessage("InterfaceVersion Get", "3")
      ' Fixed at 3 to match the ITelescopeV3 interface this class implements.
      Return 3
    End Get
  End Property

  Public ReadOnly Property Name As String Implements ITelescopeV3.Name
    Get
      Dim s_name As String = "A&M Compustar"
      TL.LogMessage("Name Get", s_name)
      Return s_name
    End Get
  End Property

  Public Sub Dispose() Implements ITelescopeV3.Dispose
    ' Disconnects the protocol object even if Connected was never set. Afterwards TL and utilities
    ' are Nothing, so any member that logs or formats values would throw on this instance.
    Compustar.Disconnect() 'ne solo per noi ;)
    ' Clean up the tracelogger and util objects
    TL.Enabled = False
    TL.Dispose()
    TL = Nothing
    utilities.Dispose()
    utilities = Nothing
  End Sub

#End Region

#Region "ITelescope Implementation"
  Public Sub AbortSlew() Implements ITelescopeV3.AbortSlew
    CheckConnected("AbortSlew")
    TL.LogMessage("AbortSlew", "Stopping every motion")
    ' Forwarded to the mount without checking whether a slew or pulse guide is in progress.
    Compustar.Abort()
  End Sub

  Public ReadOnly Property AlignmentMode() As AlignmentModes Implements ITelescopeV3.AlignmentMode
    Get
      TL.LogMessage("AlignmentMode Get", AlignmentModes.algPolar.ToString())
      ' Polar alignment is fixed; no setting changes it.
      Return AlignmentModes.algPolar
    End Get
  End Property

  ''' <summary>
  ''' Hour angle from the computed sidereal time and the mount's RA; each call queries the mount for
  ''' the clock, the longitude and the RA.
  ''' </summary>
  Private Function GetHourAngle() As Double
    Return AstroHelper.HourAngle(SiderealTime, RightAscension)
  End Function

  ''' <summary>
  ''' Same calculation with a caller-supplied RA in hours.
  ''' </summary>
  Private Function GetHourAngle(ByVal RA As Double) As double
    Return AstroHelper.HourAngle(SiderealTime, RA)
  End Function

  Public ReadOnly Property Altitude As Double Implements ITelescopeV3.Altitude
    Get
      ' Altitude is computed from the mount's Dec, the hour angle and latitude rather than read
      ' from the mount. Each input is a separate query, so on a moving mount they may come from
      ' slightly different moments.
      Dim rDec, rHA, rLat As Double
      CheckConnected("Altitude")
      Dim dAltitude As Double
      rDec = AstroHelper.Rad(Me.Declination)
      rHA = AstroHelper.Rad(GetHourAngle)
      rLat = AstroHelper.Rad(SiteLatitude)

      ' sin(alt) = sin(lat)·sin(dec) + cos(lat)·cos(dec)·cos(HA). For lat 45°, dec 45° and HA 0
      ' this gives 0.5 + 0.5 = 1, so alt = 90°, the zenith.
      dAltitude = Math.Sin(rLat) * Math.Sin(rDec) + Math.Cos(rLat) * Math.Cos(rDec) * Math.Cos(rHA)
      dAltitude = AstroHelper.Deg(Math.Asin(dAltitude))
      Return dAltitude
    End Get
  End Property

  Public ReadOnly Property ApertureArea() As Double Implements ITelescopeV3.ApertureArea
    Get
      TL.LogMessage("ApertureArea Get", "Not implemented")
      Throw New PropertyNotImplementedException("ApertureArea", False)
    End Get
  End Property

  Public ReadOnly Property ApertureDiameter() As Double Implements ITelescopeV3.ApertureDiameter
    Get
      TL.LogMessage("ApertureDiameter Get", "Not implemented")
      Throw New PropertyNotImplementedException("ApertureDiameter", False)
    End Get
  End Property

  Public ReadOnly Property AtHome() As Boolean Implements ITelescopeV3.AtHome
    Get
      TL.LogMessage("AtHome", "Get - " + False.ToString())
      Return False
    End Get
    End Property

  Public ReadOnly Property AtPark() As Boolean Implements ITelescopeV3.AtPark
    Get
      Dim bParked As Boolean
      CheckConnected("AtPark")
      bParked = Compustar.Parked
      TL.LogMessage("AtPark", "Get - " & bParked.ToString)
      LocalAtPark = bParked
      Return bParked
    End Get
  End Property

  Public Function AxisRates(ByVal Axis As TelescopeAxes) As IAxisRates _
      Implements ITelescopeV3.AxisRates
    TL.LogMessage("AxisRates", "Get - " & Axis.ToString())
    Return New AxisRates(Axis)
  End Function

  Public ReadOnly Property Azimuth() As Double Implements ITelescopeV3.Azimuth
    Get
      ' Uses the same three inputs as Altitude, each read from the mount separately.
      Dim rDec, rHA, rLat As Double
      CheckConnected("Azimuth")
      Dim dAzimuth As Double
      rDec = AstroHelper.Rad(Me.Declination)
      rHA = AstroHelper.Rad(GetHourAngle)
      rLat = AstroHelper.Rad(SiteLatitude)

      ' Atan2 gives an azimuth measured from south, in −180..180. An object on the meridian (HA 0)
      ' with dec below the latitude gives Atan2(0, cos(lat)·(tan(lat) − tan(dec))) = Atan2(0,
      ' positive) = 0.
      dAzimuth = AstroHelper.Deg(Math.Atan2(Math.Sin(rHA), Math.Cos(rHA) * Math.Sin(rLat) - Math.Tan(rDec) * Math.Cos(rLat)))
      ' Adding 180 turns the south-based angle into a north-based one in 0..360, and Mod maps
      ' exactly 360 to 0. The meridian example above becomes 180, due south.
      dAzimuth = (dAzimuth + 180.0) Mod 360.0
      Return dAzimuth
    End Get
  End Property

  Public ReadOnly Property CanFindHome() As Boolean Implements ITelescopeV3.CanFindHome
    Get
      TL.LogMessage("CanFindHome", "Get - " + False.ToString())
      Return False
    End Get
  End Property

  Public Function CanMoveAxis(ByVal Axis As TelescopeAxes) As Boolean _
      Implements ITelescopeV3.CanMoveAxis
    TL.LogMessage("CanMoveAxis", "Get - " & Axis.ToString())
    ' All three defined axes report False; any other value throws InvalidValueException.
    Select Case Axis
      Case TelescopeAxes.axisPrimary ' Not implemented
                Return False
      Case TelescopeAxes.axisSecondary ' Not implemented
                Return False
      Case TelescopeAxes.axisTertiary ' Not implemented
                Return False
            Case Else
                Throw New InvalidValueException("CanMoveAxis", Axis.ToString(), "0 to 2")
        End Select
    End Function

  Public ReadOnly Property CanPark() As Boolean Implements ITelescopeV3.CanPark
    Get
      TL.LogMessage("CanPark", "Get - " + True.ToString)
      Return True
    End Get
  End Property

  Public ReadOnly Property CanPulseGuide() As Boolean Implements ITelescopeV3.CanPulseGuide
    Get
      TL.LogMessage("CanPulseGuide", "Get - " + True.ToString())
      Return True
    End Get
  End Property

  Public ReadOnly Property CanSetDeclinationRate() As Boolean Implements ITelescopeV3.CanSetDeclinationRate
    Get
      TL.LogMessage("CanSetDeclinationRate", "Get - " + False.ToString())
      Return False
    End Get
  End Property

  Public ReadOnly Property CanSetGuideRates() As Boolean Implements ITelescopeV3.CanSetGuideRates
    Get
      TL.LogMessage("CanSetGuideRates", "Get - " + True.ToString())
      Return True
    End Get
  End Property

  Public ReadOnly Property CanSetPark() As Boolean Implements ITelescopeV3.CanSetPark
    Get
      TL.LogMessage("CanSetPark", "Get - " + False.ToString)
      Return False
    End Get
  End Property

  Public ReadOnly Property CanSetPierSide() As Boolean Implements ITelescopeV3.CanSetPierSide
    Get
      TL.LogMessage("CanSetPierSide", "Get - " + False.ToString)
      Return False
    End Get
  End Property

  Public ReadOnly Property CanSetRightAscensionRate() As Boolean Implements ITelescopeV3.CanSetRightAscensionRate
    Get
      TL.LogMessage("CanSetRightAscensionRate", "Get - " + False.ToString())
      Return False
    End Get
  End Property

  Public ReadOnly Property CanSetTracking() As Boolean Implements ITelescopeV3.CanSetTracking
    Get
      TL.LogMessage("CanSetTracking", "Get - " + True.ToString())
      Return True
    End Get
  End Property

  Public ReadOnly Property CanSlew() As Boolean Implements ITelescopeV3.CanSlew
    Get
      TL.LogMessage("CanSlew", "Get - " + True.ToString())
      Return True
    End Get
  End Property

  Public ReadOnly Property CanSlewAltAz() As Boolean Implements ITelescopeV3.CanSlewAltAz
    Get
      TL.LogMessage("CanSlewAltAz", "Get - " + False.ToString())
      Return False
    End Get
  End Property

  Public ReadOnly Property CanSlewAltAzAsync() As Boolean Implements ITelescopeV3.CanSlewAltAzAsync
    Get
      TL.LogMessage("CanSlewAltAzAsync", "Get - " + False.ToString())
      Return False
    End Get
  End Property

  Public ReadOnly Property CanSlewAsync() As Boolean Implements ITelescopeV3.CanSlewAsync
    Get
      TL.LogMessage("CanSlewAsync", "Get - " + True.ToString())
      Return True
    End Get
  End Property

  Public ReadOnly Property CanSync() As Boolean Implements ITelescopeV3.CanSync
    Get
      TL.LogMessage("CanSync", "Get - " + True.ToString)
      Return True
    End Get
  End Property

  Public ReadOnly Property CanSyncAltAz() As Boolean Implements ITelescopeV3.CanSyncAltAz
    Get
      TL.LogMessage("CanSyncAltAz", "Get - " + False.ToString)
      Return False
    End Get
  End Property

  Public ReadOnly Property CanUnpark() As Boolean Implements ITelescopeV3.CanUnpark
    Get
      TL.LogMessage("CanUnpark", "Get - " + True.ToString())
      Return True
    End Get
  End Property

  Public ReadOnly Property Declination() As Double Implements ITelescopeV3.Declination
    Get
      Mylog("Richiesta declinazione")
       CheckConnected("Declination")
      Dim dDeclination As Double = Compustar.Declination
      ' Degrees, logged in D:M:S form through the utilities object.
      TL.LogMessage("Declination", "Get - " + utilities.DegreesToDMS(dDeclination, ":", ":"))
      Return dDeclination
    End Get
  End Property

  Public Property DeclinationRate() As Double Implements ITelescopeV3.DeclinationRate
    Get
      ' The getter always returns 0; the setter throws.
      Dim dDeclinationRate As Double = 0.0
      TL.LogMessage("DeclinationRate", "Get - " + dDeclinationRate.ToString())
      Return dDeclinationRate
    End Get
    Set(ByVal value As Double)
      TL.LogMessage("DeclinationRate Set", "Not implemented")
      Throw New PropertyNotImplementedException("DeclinationRate", True)
    End Set
  End Property

  Public Function DestinationSideOfPier(ByVal RightAscension As Double, ByVal Declination As Double) As PierSide Implements ITelescopeV3.DestinationSideOfPier
    TL.LogMessage("DestinationSideOfPier Get", "Not implemented")
    Throw New PropertyNotImplementedException("DestinationSideOfPier", False)
  End Function

  Public Property DoesRefraction() As Boolean Implements ITelescopeV3.DoesRefraction
    Get
            TL.LogMessage("DoesRefraction Get", "Not implemented")
            Throw New ASCOM.PropertyNotImplementedException("DoesRefraction", False)
    End Get
    Set(value As Boolean)
            TL.LogMessage("DoesRefraction Set", "Not implemented")
            Throw New ASCOM.PropertyNotImplementedException("DoesRefraction", True)
    End Set
  End Property

    Public ReadOnly Property EquatorialSystem() As EquatorialCoordinateType Implements ITelescopeV3.EquatorialSystem
        Get
            ' Coordinates are reported as J2000.
            Dim eqSystem As EquatorialCoordinateType = EquatorialCoordinateType.equJ2000
            TL.LogMessage("EquatorialSystem", "Get - " + eqSystem.ToString())
            Return eqSystem
        End Get
    End Property

  Public Sub FindHome() Implements ITelescopeV3.FindHome
    TL.LogMessage("FindHome", "Not implemented")
    Throw New MethodNotImplementedException("FindHome")
  End Sub

  Public ReadOnly Property FocalLength() As Double Implements ITelescopeV3.FocalLength
    Get
            TL.LogMessage("FocalLength Get", "Not implemented")
            Throw New ASCOM.PropertyNotImplementedException("FocalLength", False)
        End Get
    End Property

  Public Property GuideRateDeclination() As Double Implements ITelescopeV3.GuideRateDeclination
    Get
            ' Both guide-rate properties read and write the same single GuideSpeed on the mount.
            ' Setting one changes what both return.
            CheckConnected("GuideRateDeclination")
            Return MyRateToDegSec(Compustar.GuideSpeed)
        End Get
        Set(ByVal value As Double)
            CheckConnected("GuideRateDeclination")
            ' DegSecToMyRate clamps values above the byte range to 255.
            Compustar.GuideSpeed = DegSecToMyRate(value)
        End Set
  End Property

  Public Property GuideRateRightAscension() As Double Implements ITelescopeV3.GuideRateRightAscension
    Get
            CheckConnected("GuideRateRightAscension")
            Return MyRateToDegSec(Compustar.GuideSpeed)
        End Get
        Set(ByVal value As Double)
            CheckConnected("GuideRateRightAscension")
            Compustar.GuideSpeed = DegSecToMyRate(value)
        End Set
  End Property

  Public ReadOnly Property IsPulseGuiding() As Boolean Implements ITelescopeV3.IsPulseGuiding
    Get
      CheckConnected("IsPulseGuiding")
      Dim bPulseGuiding As Boolean = Compustar.PulseGuiding
      TL.LogMessage("IsPulseGuiding Get", CStr(bPulseGuiding))
      Return bPulseGuiding
    End Get
  End Property

  Public Sub MoveAxis(ByVal Axis As TelescopeAxes, ByVal Rate As Double) Implements ITelescopeV3.MoveAxis
    TL.LogMessage("MoveAxis", "Not implemented")
    Throw New MethodNotImplementedException("MoveAxis")
  End Sub

  Public Sub Park() Implements ITelescopeV3.Park
    CheckConnected("Park")
    Compustar.Park()
    ' Recorded locally so PulseGuide and slews can refuse to run without a mount query.
    LocalAtPark = True
  End Sub

  Public Sub PulseGuide(ByVal Direction As GuideDirections, ByVal Duration As Integer) _
      Implements ITelescopeV3.PulseGuide
    CheckConnected("PulseGuide")
    ' Tests the local flag, not AtPark, so no extra mount round trip is made per pulse.
    If LocalAtPark Then
      Throw New InvalidOperationException()
        Else
      ' Direction and Duration (milliseconds, as ITelescopeV3 defines it) are passed on unchanged.
      Compustar.PulseGuide(Direction, Duration)
    End If
  End Sub

  Public ReadOnly Property RightAscension() As Double Implements ITelescopeV3.RightAscension
    Get
      CheckConnected("RightAscension")
      ' RightAscention is the protocol object's own spelling; the value is in hours and is logged
      ' as H:M:S.
      Dim dRightAscension As Double = Compustar.RightAscention
      TL.LogMessage("RightAscension", "Get - " + utilities.HoursToHMS(dRightAscension))
      Return dRightAscension
    End Get
  End Property

  Public Property RightAscensionRate() As Double Implements ITelescopeV3.RightAscensionRate
    Get
      ' The getter always returns 0; the setter throws.
      Dim dRightAscensionRate As Double = 0
      TL.LogMessage("RightAscensionRate", "Get - " + dRightAscensionRate.ToString())
      Return dRightAscensionRate
    End Get
    Set(ByVal value As Double)
            TL.LogMessage("RightAscensionRate Set", "Not implemented")
            Throw New PropertyNotImplementedException("RightAscensionRate", True)
        End Set
  End Property

  Public Sub SetPark() Implements ITelescopeV3.SetPark
        TL.LogMessage("SetPark", "Not implemented")
        Throw New ASCOM.MethodNotImplementedException("SetPark")
  End Sub

  Public Property SideOfPier() As PierSide Implements ITelescopeV3.SideOfPier
    Get
            CheckConnected("SideOfPier")
            ' Read from the mount; the setter only throws.
            Return Compustar.SideOfPier
        End Get
        Set(ByVal value As PierSide)
            TL.LogMessage("SideOfPier Set", "Not implemented")
            Throw New ASCOM.PropertyNotImplementedException("SideOfPier", True)
        End Set
  End Property

  Public ReadOnly Property SiderealTime() As Double Implements ITelescopeV3.SiderealTime
    Get
      Dim dSiderealTime As Double
            ' Longitude in degrees east divided by 15 gives hours: 30° east adds 2 h.
            Dim Longitude = SiteLongitude / 15 '(+ EastOfGreenwich)
      ' UTCDate and SiteLongitude both call CheckConnected, so SiderealTime throws
      ' NotConnectedException when disconnected, even though it has no check of its own.
      dSiderealTime = AstroHelper.GreenwichSideralTime(UTCDate)
      dSiderealTime += Longitude
      ' Normalize with a 24-hour period handles sums that pass 24, such as 23 h + 2 h = 25 h.
      dSiderealTime = AstroHelper.Normalize(dSiderealTime, 24.0)
      TL.LogMessage("SiderealTime", "Get - " + dSiderealTime.ToString())
      Return dSiderealTime
    End Get
  End Property

  Public Property SiteElevation() As Double Implements ITelescopeV3.SiteElevation
    Get
            TL.LogMessage("SiteElevation Get", "Not implemented")
            Throw New ASCOM.PropertyNotImplementedException("SiteElevation", False)
        End Get
        Set(ByVal value As Double)
            TL.LogMessage("SiteElevation Set", "Not implemented")
            Throw New ASCOM.PropertyNotImplementedException("SiteElevation", True)
        End Set
  End Property

  Public Property SiteLatitude() As Double Implements ITelescopeV3.SiteLatitude
    Get
      CheckConnected("SiteLatitude")
      Return Compustar.SiteLatitude
    End Get
    Set(ByVal value As Double)
            ' Range is checked before connection, so an out-of-range latitude throws
            ' InvalidValueException even when disconnected.
            If Math.Abs(value) > 90.0 Then throw New ASCOM.InvalidValueException("SiteLatitude", value.ToString(), "-90 to +90")
      CheckConnected("SiteLatitude")
      Compustar.SiteLatitude = value
    End Set
  End Property

  Public Property SiteLongitude() As Double Implements ITelescopeV3.SiteLongitude
    Get
      CheckConnected("SiteLongitude")
      Return Compustar.SiteLongitude
    End Get
    Set(ByVal value As Double)
            ' Same order as SiteLatitude: the ±180 range check comes before the connection check.
            If Math.Abs(value) > 180.0 Then throw New ASCOM.InvalidValueException("SiteLongitude", value.ToString(), "-180 to +180")
      CheckConnected("SiteLongitude")
      Compustar.SiteLongitude = value
    End Set
  End Property

  Public Property SlewSettleTime() As Short Implements ITelescopeV3.SlewSettleTime
    Get
            TL.LogMessage("SlewSettleTime Get", "Not implemented")
            Throw New ASCOM.PropertyNotImplementedException("SlewSettleTime", False)
        End Get
    Set(value As Short)
            TL.LogMessage("SlewSettleTime Set", "Not implemented")
            Throw New ASCOM.PropertyNotImplementedException("SlewSettleTime", True)
        End Set
  End Property

  Public Sub SlewToAltAz(ByVal Azimuth As Double, ByVal Altitude As Double) Implements ITelescopeV3.SlewToAltAz
    TL.LogMessage("SlewToAltAz", "Not implemented")
    Throw New MethodNotImplementedException("SlewToAltAz")
  End Sub

  Public Sub SlewToAltAzAsync(ByVal Azimuth As Double, ByVal Altitude As Double) Implements ITelescopeV3.SlewToAltAzAsync
    TL.LogMessage("SlewToAltAzAsync", "Not implemented")
    Throw New MethodNotImplementedException("SlewToAltAzAsync")
  End Sub

  Public Sub SlewToCoordinates(ByVal RightAscension As Double, ByVal Declination As Double) Implements ITelescopeV3.SlewToCoordinates
    CheckConnected("SlewToCoordinates")
    ' The synchronous form starts the asynchronous slew, then polls Slewing every 250 ms until the
    ' mount reports done. Slewing's CheckConnected makes the loop throw if the connection is
    ' dropped meanwhile.
    SlewToCoordinatesAsync(RightAscension, Declination)
    While Slewing
      Thread.Sleep(250)
    End While
  End Sub

  Public Sub SlewToCoordinatesAsync(ByVal RightAscension As Double, ByVal Declination As Double) Implements ITelescopeV3.SlewToCoordinatesAsync
    ' Argument checks run first. The Dec test uses >=, so exactly ±90 is refused.
    If RightAscension >= 24.0 Or RightAscension < 0.0 Then throw New ASCOM.InvalidValueException("RightAscension", RightAscension.ToString(), "0 to 24")
    If Math.Abs(Declination) >= 90.0 Then throw New ASCOM.InvalidValueException("Declination", Declination.ToString(), "-90 to +90")
    ' Targets are stored before the tracking, park and connection checks, so a refused slew still
    ' leaves the new target in place.
    TargetDeclination = Declination
    TargetRightAscension = RightAscension

    ' Slews need tracking on and the local park flag clear. Tracking calls CheckConnected itself,
    ' so a disconnected driver throws there first.
    If Not Tracking Then Throw New ASCOM.InvalidOperationException
    If LocalAtPark Then Throw New ASCOM.InvalidOperationException
    CheckConnected("SlewToCoordinatesAsync")
    Dim x As Integer
    ' Each nonzero result maps to an ASCOM exception. Codes outside 0–3 fall through, and the
    ' method returns as if the slew was accepted.
    x = Compustar.SlewToCoords(RightAscension, Declination, True, True)
    Select Case x
      Case 0 'OK
      Case 1 'Low elevation
        Throw New InvalidValueException("Too low")
      Case 2 'Parked
        Throw New ParkedException
      Case 3 'Already slewing
        Throw New InvalidOperationException("Already slewing")
    End Select
    Return
  End Sub

  Public Sub SlewToTarget() Implements ITelescopeV3.SlewToTarget
    CheckConnected("SlewToTarget")
    ' Passes the backing fields directly, so the Target getters' read-before-write check is not
    ' applied on this path.
    SlewToCoordinates(lTargetRightAscension, lTargetDeclination)
  End Sub

  Public Sub SlewToTargetAsync() Implements ITelescopeV3.SlewToTargetAsync
    CheckConnected("SlewToTargetAsync")
    SlewToCoordinatesAsync(lTargetRightAscension, lTargetDeclination)
  End Sub

  Public ReadOnly Property Slewing() As Boolean Implements ITelescopeV3.Slewing
    Get
      CheckConnected("Slewing")
      Dim bSlewing As Boolean = Compustar.Slewing
      TL.LogMessage("Slewing", "Get - " + bSlewing.ToString())
      Return bSlewing
    End Get
  End Property

  Public Sub SyncToAltAz(ByVal Azimuth As Double, ByVal Altitude As Double) Implements ITelescopeV3.SyncToAltAz
    TL.LogMessage("SyncToAltAz", "Not implemented")
    Throw New MethodNotImplementedException("SyncToAltAz")
  End Sub

  Public Sub SyncToCoordinates(ByVal RightAscension As Double, ByVal Declination As Double) Implements ITelescopeV3.SyncToCoordinates
    If RightAscension >= 24.0 Or RightAscension < 0.0 Then throw New ASCOM.InvalidValueException("RightAscension", RightAscension.ToString(), "0 to 24")
    If Math.Abs(Declination) >= 90.0 Then throw New ASCOM.InvalidValueException("Declination", Declination.ToString(), "-90 to +90")
    TargetDeclination = Declination
    TargetRightAscension = RightAscension
    ' AtPark queries the mount and refreshes the local park flag. When disconnected, it throws
    ' NotConnectedException before the check below.
    If AtPark Then Throw New ASCOM.InvalidOperationException
    CheckConnected("SyncToCoordinates")
    Compustar.Sync(RightAscension, Declination)
  End Sub

  Public Sub SyncToTarget() Implements ITelescopeV3.SyncToTarget
    CheckConnected("SyncToTarget")
    SyncToCoordinates(lTargetRightAscension, lTargetDeclination)
  End Sub

    Public Property TargetDeclination() As Double Implements ITelescopeV3.TargetDeclination
        Get
            ' NaN is the unset marker the field starts with.
            If Double.IsNaN(lTargetDeclination) Then Throw New ASCOM.InvalidOperationException("Read before write")
            Return lTargetDeclination
        End Get
        Set(value As Double)
            ' Same open range as the slew and sync checks: ±90 itself is refused.
            If Math.Abs(value) >= 90 Then throw New ASCOM.InvalidValueException("TargetDeclination", value.ToString(), "-90 to +90")
            lTargetDeclination = value
        End Set
  End Property

  Public Property TargetRightAscension() As Double Implements ITelescopeV3.TargetRightAscension
    Get
            If Double.IsNaN(lTargetRightAscension) Then Throw New ASCOM.InvalidOperationException("Read before Write")
            Return lTargetRightAscension
        End Get
    Set(ByVal value As Double)
            ' RA in hours, from 0 inclusive to 24 exclusive.
            If value >= 24 Or value < 0 Then throw New ASCOM.InvalidValueException("TargetRightAscension", value.ToString(), "0 to 24")
            lTargetRightAscension = value
        End Set
  End Property

  Public Property Tracking() As Boolean Implements ITelescopeV3.Tracking
    Get
      CheckConnected("Tracking")
      Dim bTracking As Boolean = Compustar.Tracking
      TL.LogMessage("Tracking", "Get - " + bTracking.ToString())
      Return bTracking
    End Get
    Set(ByVal value As Boolean)
      CheckConnected("Tracking")
      TL.LogMessage("Tracking", "Set - " + value.ToString())
      Compustar.Tracking = value
    End Set
  End Property

  Public Property TrackingRate() As DriveRates Implements ITelescopeV3.TrackingRate
    Get
      CheckConnected("TrackingRate")
      Return Compustar.TrackingRate
    End Get
    Set(ByVal value As DriveRates)
      ' The value is validated before the connection check. driveKing and any other rate throw
      ' InvalidValueException even when disconnected.
      Select Case value
        Case DriveRates.driveSidereal, _
             DriveRates.driveLunar, _
             DriveRates.driveSolar
          CheckConnected("TrackingRate")
          Compustar.TrackingRate = value
          TL.LogMessage("TrackingRate", "Set - " & value)
        Case Else
          TL.LogMessage("TrackingRate", "Set - unsupported value " & value)
          Throw New ASCOM.InvalidValueException("TrackingRate")
      End Select
    End Set
  End Property

  Public ReadOnly Property TrackingRates() As ITrackingRates Implements ITelescopeV3.TrackingRates
    Get
      ' A new collection is built on each call; the loop only writes its entries to the trace log.
      Dim rates As ITrackingRates = New TrackingRates()
      TL.LogMessage("TrackingRates", "Get - ")
      For Each rate As DriveRates In rates
        TL.LogMessage("TrackingRates", "Get - " + rate.ToString())
      Next
      Return rates
    End Get
  End Property

  Public Property UTCDate() As DateTime Implements ITelescopeV3.UTCDate
    Get
      CheckConnected("UTCDate")
      Dim dUtcDate As DateTime = Compustar.UTCDate
      ' Logged in month/day/year order.
      TL.LogMessage("UTCDate", "Get - " + String.Format("{0:MM/dd/yy HH:mm:ss}", dUtcDate))
      Return dUtcDate
    End Get
    Set(ByVal value As DateTime)
      CheckConnected("UTCDate")
      TL.LogMessage("UTCDate", "Set - " + String.Format("{0:MM/dd/yy HH:mm:ss}", value))
      ' ConfigCompustar also writes this on connect when ProgramDateTime is set.
      Compustar.UTCDate = value
    End Set
  End Property

  Public Sub Unpark() Implements ITelescopeV3.Unpark
    CheckConnected("Unpark")
    ' Sent straight to the mount; the local park flag changes on the next AtPark read.
    Compustar.Unpark()
  End Sub

#End Region

#Region "Private properties and methods"
  ' here are some useful properties and methods that can be used as required
  ' to help with driver development

#Region "ASCOM Registration"

  ' Register or unregister driver for ASCOM. This is harmless if already
  ' registered or unregistered. 
  '
  Private Shared Sub RegUnregASCOM(ByVal bRegister As Boolean)

    ' Register and Unregister are keyed by driverID under the Telescope device type; the Profile
    ' object is disposed by the Using block.
    Using P As New ASCOM.Utilities.Profile
      P.DeviceType = "Telescope"
      If bRegister Then
        P.Register(driverID, driverDescription)
      Else
        P.Unregister(driverID)
      End If
    End Using

  End Sub

  ''' <summary>
  ''' Runs during COM registration of the assembly so the driver is added to the Profile; the Type
  ''' argument is not used.
  ''' </summary>
  <ComRegisterFunction()> _
  Public Shared Sub RegisterASCOM(ByVal T As Type)
    ' True registers the driver; UnregisterASCOM passes False to remove it.
    RegUnregASCOM(True)
  End Sub

  <ComUnregisterFunction()> _
  Public Shared Sub UnregisterASCOM(ByVal T As Type)
    RegUnregASCOM(False)
  End Sub

#End Region

#Region "ASCOM Connected Check"
  Private ReadOnly Property IsConnected() As Boolean
    Get
      Return connectedState
    End Get
  End Property

  Private Sub CheckConnected(ByVal message As String)
    ' Used at the top of most members that reach the mount. The message names the calling member
    ' in the exception.
    If Not Me.IsConnected Then
      Throw New ASCOM.NotConnectedException(message)
    End If
  End Sub
#End Region

#Region "Profile Persistence"
  ''' <summary>
  ''' Read the device configuration from the ASCOM Profile store.
  ''' </summary>
  Friend Sub ReadProfile()
        ' Each setting falls back to its default when absent. A stored value that Convert cannot
        ' parse, such as non-boolean text or a guide speed over 255, throws FormatException or
        ' OverflowException out of the constructor.
        Using driverProfile As New ASCOM.Utilities.Profile()
            driverProfile.DeviceType = "Telescope"
            traceState = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, String.Empty, traceStateDefault))
            comPort = driverProfile.GetValue(driverID, comPortProfileName, String.Empty, comPortDefault)
            ProgramDateTime = Convert.ToBoolean(driverProfile.GetValue(driverID, ProgramDateTimeProfileName, String.Empty, "True"))
            ShowRADEC = Convert.ToBoolean(driverProfile.GetValue(driverID, ShowRADECProfileName, String.Empty, "True"))
            GuideSpeed = Convert.ToByte(driverProfile.GetValue(driverID, GuideSpeedProfileName, String.Empty, "128"))
            ShowTelescopePanel = Convert.ToBoolean(driverProfile.GetValue(driverID, ShowPanelProfileName, String.Empty, "True"))
            ShowDomeOptions = Convert.ToBoolean(driverProfile.GetValue(driverID, ShowDomeOptionsProfileName, String.Empty, "False"))
            CacheLife = Convert.ToInt32(driverProfile.GetValue(driverID, CacheLifeProfileName, String.Empty, "200"))
        End Using
  End Sub

    ''' <summary>
    ''' Write the device configuration to the  ASCOM  Profile store.
    ''' </summary>
    Friend Sub WriteProfile()
        ' Writes every shared setting, whether or not the dialog changed it, as the ToString forms
        ' ReadProfile parses back.
        Using driverProfile As New ASCOM.Utilities.Profile()
            driverProfile.DeviceType = "Telescope"
            driverProfile.WriteValue(driverID, traceStateProfileName, traceState.ToString())
            driverProfile.WriteValue(driverID, comPortProfileName, comPort.ToString())
            driverProfile.WriteValue(driverID, ProgramDateTimeProfileName, ProgramDateTime.ToString)
            driverProfile.WriteValue(driverID, ShowRADECProfileName, ShowRADEC.ToString)
            driverProfile.WriteValue(driverID, GuideSpeedProfileName, GuideSpeed.ToString)
            driverProfile.WriteValue(driverID, ShowPanelProfileName, ShowTelescopePanel.ToString)
            driverProfile.WriteValue(driverID, ShowDomeOptionsProfileName, ShowDomeOptions.ToString)
            driverProfile.WriteValue(driverID, CacheLifeProfileName, CacheLife.ToString)
        End Using
    End Sub
#End Region

    ''' <summary>
    ''' Pushes the shared settings to the mount. Connecting = True also sets the mount clock when
    ''' ProgramDateTime is on, and every shown caller passes True.
    ''' </summary>
    Private Sub ConfigCompustar(ByVal Connecting As Boolean)
        If ProgramDateTime And Connecting Then 'On Connect add mount date\time with PC date\time
            ' This goes through the UTCDate property, which calls CheckConnected, so
            ' connectedState must already be True.
            UTCDate = Date.UtcNow
        End If
        Compustar.ShowRaDec = ShowRADEC 'Sho DEC/Ra on LCD
        Compustar.GuideSpeed = GuideSpeed 'Guide speed
    End Sub

    Private Function MyRateToDegSec(ByVal Value As Byte) As Double
        ' Byte to deg/s; for example 128 gives about 0.0020972.
        Return Value * RateDegSec
    End Function

    Private Function DegSecToMyRate(ByVal Value As Double) As Byte
        ' CInt rounds to the nearest integer, with ties to even. 0.001 deg/s ÷ RateDegSec ≈ 61.03
        ' gives 61, and 0.005 gives about 305.2, which is clamped to 255.
        Dim t As Integer = CInt(Value / RateDegSec)
        If t > 255 Then
            t = 255
        End If
        Return t
    End Function

    ''' <summary>
    ''' Starts a thread only when no panel exists. Windows Forms needs an STA thread, and
    ''' Application.Run on that thread gives the panel its own message loop apart from the client's
    ''' thread.
    ''' </summary>
    Private Sub iShowTCP() 'Show Telescope control panel
        SyncLock gTCPSync
            If TCP Is Nothing Then
                gTCPThread = New Threading.Thread(AddressOf TCPCreationThread)
                gTCPThread.SetApartmentState(ApartmentState.STA)
                ' The arguments travel as an object array that TCPCreationThread unpacks by
                ' position.
                gTCPThread.Start(New Object() {Compustar, ShowDomeOptions})
            End If
        End SyncLock
    End Sub

    Private Sub TCPCreationThread(Parameters As Object) 'Telescope Control Panel creation thread
        Dim drv As CompustarProtocol = Parameters(0)
        Dim DomeOptions As Boolean = Parameters(1)
        ' TCP is assigned here on the new thread, outside gTCPSync, so it stays Nothing for a
        ' short time after iShowTCP returns.
        TCP = New TelescopeControlPanel
        TCP.TCPShowThread(drv, DomeOptions)
        ' Blocks this thread until the panel form closes.
        Application.Run(TCP)
    End Sub

    Private Sub iCloseTCP() 'Telescope control panel close
        SyncLock gTCPSync
            ' Polls every 50 ms until the panel thread has assigned TCP, which covers the gap
            ' after iShowTCP starts the thread.
            Do
                If Not TCP Is Nothing Then
                    ' BeginInvoke runs TCPClose on the panel's own UI thread, which owns its
                    ' controls, and does not wait for it.
                    TCP.BeginInvoke(Sub() TCP.TCPClose())
                    Exit Do
                End If
                Threading.Thread.Sleep(50)
            Loop
            If Not gTCPThread Is Nothing Then
                ' Waits for Application.Run to return, so the panel thread has ended before TCP
                ' and the thread field are cleared.
                gTCPThread.Join()
            End If
            TCP = Nothing
            gTCPThread = Nothing
        End SyncLock
    End Sub

#End Region

End Class
