' Stand-in for the ASCOM Platform's device interfaces, which cannot be had here.

Namespace DeviceInterface

    Public Enum AlignmentModes
        algAltAz = 0
        algPolar = 1
        algGermanPolar = 2
    End Enum

    Public Enum DriveRates
        driveSidereal = 0
        driveLunar = 1
        driveSolar = 2
        driveKing = 3
    End Enum

    ''' <summary>
    ''' ASCOM's enumeration calls value 1 equLocalTopocentric and also has equJ2050 (3) and equB1950
    ''' (4), which this stub lacks.
    ''' </summary>
    Public Enum EquatorialCoordinateType
        equOther = 0
        equTopocentric = 1
        equJ2000 = 2
    End Enum

    Public Enum GuideDirections
        guideNorth = 0
        guideSouth = 1
        guideEast = 2
        guideWest = 3
    End Enum

    Public Enum PierSide
        pierUnknown = -1
        pierEast = 0
        pierWest = 1
    End Enum

    Public Enum TelescopeAxes
        axisPrimary = 0
        axisSecondary = 1
        axisTertiary = 2
    End Enum

    ''' <summary>
    ''' ASCOM's IAxisRates also declares a one-based Item indexer and Dispose; this stub asks only
    ''' for Count and the enumerator, so AxisRates needs no more than those.
    ''' </summary>
    Public Interface IAxisRates
        Inherits IEnumerable
        ReadOnly Property Count As Integer
    End Interface

    ''' <summary>
    ''' ASCOM's ITrackingRates also has a one-based Item indexer and Dispose, which this stub does
    ''' not require of TrackingRates.
    ''' </summary>
    Public Interface ITrackingRates
        Inherits IEnumerable
        ReadOnly Property Count As Integer
    End Interface

    Public Interface ITelescopeV3
        Sub SetupDialog()
        ReadOnly Property SupportedActions As ArrayList
        Function Action(ActionName As String, ActionParameters As String) As String
        Sub CommandBlind(Command As String, Optional Raw As Boolean = False)
        Function CommandBool(Command As String, Optional Raw As Boolean = False) As Boolean
        Function CommandString(Command As String, Optional Raw As Boolean = False) As String
        Property Connected As Boolean
        ReadOnly Property Description As String
        ReadOnly Property DriverInfo As String
        ReadOnly Property DriverVersion As String
        ReadOnly Property InterfaceVersion As Short
        ReadOnly Property Name As String
        Sub Dispose()
        Sub AbortSlew()
        ReadOnly Property AlignmentMode As AlignmentModes
        ReadOnly Property Altitude As Double
        ReadOnly Property ApertureArea As Double
        ReadOnly Property ApertureDiameter As Double
        ReadOnly Property AtHome As Boolean
        ReadOnly Property AtPark As Boolean
        Function AxisRates(Axis As TelescopeAxes) As IAxisRates
        ReadOnly Property Azimuth As Double
        ReadOnly Property CanFindHome As Boolean
        Function CanMoveAxis(Axis As TelescopeAxes) As Boolean
        ReadOnly Property CanPark As Boolean
        ReadOnly Property CanPulseGuide As Boolean
        ReadOnly Property CanSetDeclinationRate As Boolean
        ReadOnly Property CanSetGuideRates As Boolean
        ReadOnly Property CanSetPark As Boolean
        ReadOnly Property CanSetPierSide As Boolean
        ReadOnly Property CanSetRightAscensionRate As Boolean
        ReadOnly Property CanSetTracking As Boolean
        ReadOnly Property CanSlew As Boolean
        ReadOnly Property CanSlewAltAz As Boolean
        ReadOnly Property CanSlewAltAzAsync As Boolean
        ReadOnly Property CanSlewAsync As Boolean
        ReadOnly Property CanSync As Boolean
        ReadOnly Property CanSyncAltAz As Boolean
        ReadOnly Property CanUnpark As Boolean
        ReadOnly Property Declination As Double
        Property DeclinationRate As Double
        Function DestinationSideOfPier(RightAscension As Double, Declination As Double) As PierSide
        Property DoesRefraction As Boolean
        ReadOnly Property EquatorialSystem As EquatorialCoordinateType
        Sub FindHome()
        ReadOnly Property FocalLength As Double
        Property GuideRateDeclination As Double
        Property GuideRateRightAscension As Double
        ReadOnly Property IsPulseGuiding As Boolean
        Sub MoveAxis(Axis As TelescopeAxes, Rate As Double)
        Sub Park()
        Sub PulseGuide(Direction As GuideDirections, Duration As Integer)
        ReadOnly Property RightAscension As Double
        Property RightAscensionRate As Double
        Sub SetPark()
        Property SideOfPier As PierSide
        ReadOnly Property SiderealTime As Double
        Property SiteElevation As Double
        Property SiteLatitude As Double
        Property SiteLongitude As Double
        Property SlewSettleTime As Short
        Sub SlewToAltAz(Azimuth As Double, Altitude As Double)
        Sub SlewToAltAzAsync(Azimuth As Double, Altitude As Double)
        Sub SlewToCoordinates(RightAscension As Double, Declination As Double)
        Sub SlewToCoordinatesAsync(RightAscension As Double, Declination As Double)
        Sub SlewToTarget()
        Sub SlewToTargetAsync()
        ReadOnly Property Slewing As Boolean
        Sub SyncToAltAz(Azimuth As Double, Altitude As Double)
        Sub SyncToCoordinates(RightAscension As Double, Declination As Double)
        Sub SyncToTarget()
        Property TargetDeclination As Double
        Property TargetRightAscension As Double
        Property Tracking As Boolean
        Property TrackingRate As DriveRates
        ReadOnly Property TrackingRates As ITrackingRates
        Property UTCDate As DateTime
        Sub Unpark()
    End Interface

End Namespace
