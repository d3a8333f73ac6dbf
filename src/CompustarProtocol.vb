Imports ASCOM.DeviceInterface
Imports System.Timers
Imports System.Threading

Public Class CompustarProtocol

    ''' <summary>
    ''' Each value is sent as one byte after the 39 header byte.
    ''' </summary>
    Private Enum eCommands As Integer
        'for the next 3 commands following the 'PC' header send just \r to terminate the respose
        'if we receive 6 bytes back these all come back as 1/100 of a second resolution
        'eg. value = \xxx\xxx\xxx - >  409.62
        '    value = \xxx\xxx\xx\x0A -> 4096.2 presumably if bit eight is set we get the extra byte added
        '    value = 6f9d17e8 ->        -409.62
        ' the data tends to come back as days hours minutes seconds for the 4 bytes for Get date/time
        GET_RA = 0 '                Description RA position, -409.62 to +409.61 hours
        GET_DEC = 1 '               Description DEC position, -32767 to +32767 S+ or N- in 1/50 of a degree
        GET_SITE_LONG = 2 '         Description Get Longitude format 0-23.59 deg W+
        GET_SITE_LAT = 3 '          Description represents latitude in 1/60 of a degree -23:59 to 23:59 S- to N+
        GET_DATETIME = 4 '          Description get date & time from driver ?? 100's of a second?

        SET_SITE_LONG = 128 '       Set longitude using the same format as Get_A
        SET_SITE_LAT = 129 '        Set latitude using the same format as Get_A1
        SET_TIME = 130 '            Set the time, in the layout of GET_DATETIME's first 3 bytes
        SET_DATE = 131 '            Set the date, in the layout of GET_DATETIME's last 3 bytes
        SHOW_RADEC = 132 '          make RA and DEC show down (swap for the 3rd line)
        SLEW_COORD = 133 '          slew to the given coordinate
        SYNC_COORD = 134 '          synchronise pointing to the supplied coord
        NOP = 135
        PARK = 136
        UNPARK = 137
        GET_STATUS = 138

        SET_TRACKING = 139 '        set track status


        SET_GUIDESPEED = 140

        '    ************* New commands *************************

        PULSE_GUIDE_E = 141
        PULSE_GUIDE_W = 142
        PULSE_GUIDE_N = 143
        PULSE_GUIDE_S = 144
        GET_ALL = 145 '                 x for array and 0 (the lower case letter ell lower case)
        GET_OPTIONS = 146
        SET_OPTIONS = 147
        GET_TRACKING_RATE = 148
        SET_TRACKING_RATE = 149
        GET_STATUS2 = 150
        SET_SPEED = 151

        '************ MM commands MTU installation ************
        MM_OFF = 152 '                  Immediate stop for all axis, don't wait for next iteration
        MM_LEFT = 153 'Left as is azmiuth drive in True sky slave mode
        MM_RIGHT = 154 '                Right as is azmiuth drive in True sky slave mode
        MM_DOWN = 155 '                 Stop azmiuth and drop down altitude
        MM_DOWN_LEFT = 156 '            Left and drop down
        MM_DOWN_RIGHT = 157 '           Right and drop down
        MM_UP = 158 '                   Stop azmiuth and go up fast
        MM_UP_LEFT = 159 '              Left and go up
        MM_UP_RIGHT = 160 '             Right and go up
        '************ end of MTU commands ************

        DOME_ALIGN = 161 '          Force the Dome Alignment bubble to pop-up again, typically used for two stage slew (coarse and fine)

    End Enum

    ''' <summary>
    ''' The absolute value is the byte count on the wire. A negative value means one extra trailing
    ''' sign byte: Signed16 is 2 magnitude bytes plus 1 sign byte.
    ''' </summary>
    Private Enum eNumber As Integer
        Unsigned8 = 1
        Unsigned16 = 2
        Unsigned24 = 3
        Signed16 = -3
        Signed24 = -4
    End Enum

    ''' <summary>
    ''' Bits of the GET_STATUS reply byte.
    ''' </summary>
    Private Enum eStatusMask As Byte
        MovingRA = 1 '           move pending (ra)
        MovingDec = 2 '          move pending (dec)
        Moving = MovingRA Or MovingDec
        Parking = 4 '          in process of parking
        Parked = 8 '          comustar parked
        Tracking = 16
        Slewing = 32 '          in the process of slewing
        PulseGuidingRA = 64
        PulseGuidingDEC = 128
        PulseGuiding = PulseGuidingRA Or PulseGuidingDEC
    End Enum

    Public Enum eOptions As Integer
        [Option] = 0
        Option8 = 1
        Option9 = 2
    End Enum

    ''' <summary>
    ''' The last value read for a command and the time it was read, used for CacheLife.
    ''' </summary>
    Private Class sCachedData
        Public Value As Integer
        Public DT As Date
    End Class

    Public Enum eSpeed As Byte
        [Set] = 0
        Slew = 1
        Toggle = 2 '           undocumented - used by stargo
    End Enum

    Private Const Preambolo As String = "PC"

    'hardware
    Private Const BAUD_RATE As Integer = 9600

    'Timeouts
    Private Const TIMEOUT_L As Integer = 5000
    Private Const TIMEOUT_M As Integer = 2000
    Private Const TIMEOUT_S As Integer = 1000

    Private Const TICK As Double = 18.7245714 '50 ticks per degree ra (5760 (24 * 60 * 4) / 360 ) = 16 degreers per second

    Private Const DriverExceptionMsgCommError As String = "Communication error"
    Private Const DriverExceptionMsgCommTimeout As String = "Communication timeout"
    Private Const DriverExceptionMsgCompustarError As String = "Compustar error"

    Private Shared SerializationSem As New Object 'sync object for SharedResources

    ''' <summary>
    ''' Shared by all instances. The cached RA, Dec and status values are shared as well.
    ''' </summary>
    Public Shared CacheLife As Integer 'in milliseconds

    Private Shared gVersionString As String
    Private Shared gVersion As Integer
    Private Shared gNextDateUpdate As Date
    Private Shared gDateDifference As TimeSpan
    Private Shared gCachedLatitude As Double
    Private Shared gCachedLongitude As Double
    Private Shared gCachedIsTracking As Boolean
    Private Shared gCachedTrackingRate As DeviceInterface.DriveRates
    Private Shared gShowRADec As Boolean
    Private Shared gCachedGuideSpeed As Byte
    Private Shared gCachedOption As Byte
    Private Shared gCachedOption8 As Byte
    Private Shared gCachedOption9 As Byte
    Private Shared gCachedOptionX As Byte
    Private gConnected As Boolean
    Private Shared gConnections As Integer
    Private Shared gInitDone As Boolean

    'serial
    Private Shared AscomSerial As Utilities.Serial

    'MTU/Manual Move (handset)
    Private Shared WithEvents gMMTimer As New Timers.Timer(200)

    Private Const bitMMSouth As Integer = 1
    Private Const bitMMEast As Integer = 2
    Private Const bitMMWest As Integer = 4
    Private Const bitMMNorth As Integer = 8

    Private Shared gMMBits As Byte 'to keep track of pressed keys
    Private Shared gMMZeroCounts As Integer

    Private Shared gCachedNumRA As New sCachedData
    Private Shared gCachedNumDec As New sCachedData
    Private Shared gCachedNumStatus As New sCachedData
    Private Shared gCachedNumStatus2 As New sCachedData

    '========
    'Properties
    '========

    ReadOnly Property Version() As Integer
        Get
            Return gVersion
        End Get
    End Property

    ReadOnly Property Connections() As Integer
        Get
            Return gConnections
        End Get
    End Property

    ReadOnly Property InitDone() As Boolean
        Get
            Return gInitDone
        End Get
    End Property

    '-------------------------------------------------------------------------------------------------
    'Sub: SetInitDone
    'Purpose: Multiple instances of CompustarProtocol know if one of them has already perform
    '         a complete driver initialization. If this variable is false, an instance will perfom
    '         a full initialization during a 'connect'. Otherwise it will perform a quick connect
    '-------------------------------------------------------------------------------------------------
    Public Sub SetInitDone()
        'True if the ascom driver initializes its internal variables
        gInitDone = True
    End Sub

    '====================
    '== public methods ==
    '====================

    '-------------------------------------------------------------------------------------------------
    'Sub: Connect
    'Purpose: Start the connection to the compustar
    '-------------------------------------------------------------------------------------------------
    Public Sub Connect(ByVal ComPort As String, pShowErrorsOnConnect As Boolean)
        ' Reference counted across instances: only the first Connect opens the port. gConnected is
        ' per instance, so one instance counts once however often it connects.
        SyncLock SerializationSem
            If gConnected Then Exit Sub
            If gConnections = 0 Then
                iConnect(ComPort, pShowErrorsOnConnect)
                gConnections = 1
            Else
                gConnections = gConnections + 1
            End If
            gConnected = gConnections > 0
        End SyncLock
    End Sub

    '-------------------------------------------------------------------------------------------------
    'Sub: Disconnect
    'Purpose: Disconnect from the Compustar
    '-------------------------------------------------------------------------------------------------
    Public Sub Disconnect()

        SyncLock SerializationSem
            If Not gConnected Then Exit Sub

            If gConnections = 0 Then
                ' should NEVER happen
                Throw New System.Exception
            Else
                gConnections = gConnections - 1 'if gconnections = 0 will go in "else / close com port "
            End If

            'releases serial port (closes it)
            If gConnections = 0 Then

                ' Errors here are swallowed so that gConnected is still cleared.
                Try
                    gMMTimer.Enabled = False
                    AscomSerial.DTREnable = False
                    AscomSerial.Connected = False
                Catch ex As Exception
                End Try

            End If
            gConnected = False

        End SyncLock
    End Sub

    '--------------
    Public Property SiteLatitude() As Double
        Get
            Return gCachedLatitude
        End Get
        Set(ByVal value As Double)
            SyncLock SerializationSem
                ' Converting to Integer rounds to whole arc minutes. Example: 45.51 gives 2731.
                Dim WL As Integer = value * 60
                iSendNumber(eCommands.SET_SITE_LAT, WL, eNumber.Signed16, TIMEOUT_M, eCommands.SET_SITE_LAT.ToString)
                gCachedLatitude = WL / 60
            End SyncLock
        End Set
    End Property

    Public Property SiteLongitude() As Double
        Get
            Return gCachedLongitude
        End Get
        Set(ByVal value As Double)
            SyncLock SerializationSem
                Dim WL As Integer

                ' Inverse of the mapping in iConnect. Example: -120 sends 7200 and +20 sends
                ' 20400.
                If value <= 0 Then
                    value = -1 * value

                Else
                    value = (360 - value)
                End If
                WL = value * 60
                iSendNumber(eCommands.SET_SITE_LONG, WL, eNumber.Unsigned16, TIMEOUT_M, eCommands.SET_SITE_LONG.ToString)
                gCachedLongitude = IIf(WL > 10800, 360 - WL / 60, -WL / 60)
            End SyncLock
        End Set
    End Property

    Public Property ShowRaDec() As Boolean
        Get
            Return gShowRADec
        End Get
        Set(ByVal value As Boolean)
            SyncLock SerializationSem
                gShowRADec = value
                iSendNumber(eCommands.SHOW_RADEC, IIf(gShowRADec, 1, 0), eNumber.Unsigned8, TIMEOUT_S, eCommands.SHOW_RADEC.ToString)
            End SyncLock
        End Set
    End Property

    Public Property GuideSpeed() As Byte
        Get
            Return gCachedGuideSpeed
        End Get
        Set(ByVal value As Byte)
            SyncLock SerializationSem
                gCachedGuideSpeed = value
                iSendNumber(eCommands.SET_GUIDESPEED, gCachedGuideSpeed, eNumber.Unsigned8, TIMEOUT_M, eCommands.SET_GUIDESPEED.ToString)
            End SyncLock
        End Set
    End Property

    Public Sub Abort()
        'send any byte to stop everything
        SyncLock SerializationSem
            ' A single byte without the 39 header. The echo result is not checked.
            iSendByte(0)
            iEndCache()
        End SyncLock
    End Sub

    Public Function Park() As Boolean
        Dim B As Byte
        SyncLock SerializationSem
            B = iGetNumber(eCommands.PARK, eNumber.Unsigned8, TIMEOUT_M, eCommands.PARK.ToString)
        End SyncLock
        ' A reply byte of 0 means the park was accepted.
        Return B = 0
    End Function

    Public Function SlewToCoords(ByVal RA As Double, ByVal Dec As Double, ByVal ApplyRefraction As Boolean, ByVal CheckAlt As Boolean) As Integer
        Dim I As Integer
        SyncLock SerializationSem
            I = iSlewToCoords(RA, Dec, ApplyRefraction, CheckAlt)
        End SyncLock
        Return I
    End Function

    Public Sub Sync(ByVal RA As Double, ByVal Dec As Double)
        SyncLock SerializationSem
            iSync(RA, Dec)
        End SyncLock
    End Sub

    '-------------
    ReadOnly Property Declination() As Double
        Get
            Dim I As Integer
            SyncLock SerializationSem
                I = iGetNumber(eCommands.GET_DEC, eNumber.Signed24, TIMEOUT_S, eCommands.GET_DEC.ToString)
            End SyncLock
            ' Dec arrives in 1/7680 degree. Example: 7680 gives 1.0.
            Return (I / 7680)
        End Get
    End Property

    ReadOnly Property RightAscention() As Double
        Get
            Dim i As Double
            SyncLock SerializationSem
                i = iGetNumber(eCommands.GET_RA, eNumber.Unsigned24, TIMEOUT_S, eCommands.GET_DEC.ToString)
            End SyncLock
            ' RA arrives in 1/192000 hour. Example: 2304000 gives 12.0.
            Return (i / 192000)
        End Get
    End Property

    ReadOnly Property Parked() As Boolean
        Get
            Dim b As Boolean
            SyncLock SerializationSem
                b = iGetStatusFlag(eStatusMask.Parked)
            End SyncLock
            Return b
        End Get
    End Property

    ReadOnly Property PulseGuiding() As Boolean
        Get
            Dim b As Boolean
            SyncLock SerializationSem
                b = iGetStatusFlag(eStatusMask.PulseGuiding)
            End SyncLock
            Return b
        End Get
    End Property

    ReadOnly Property Slewing() As Boolean
        Get
            Dim b As Boolean
            SyncLock SerializationSem
                b = iGetStatusFlag(eStatusMask.Slewing)
            End SyncLock
            Return b
        End Get
    End Property

    '-------------
    Public Property Tracking() As Boolean
        Get
            Return gCachedIsTracking
        End Get
        Set(ByVal value As Boolean)
            SyncLock SerializationSem
                gCachedIsTracking = value
                Dim B As Byte = IIf(value, 1, 0)
                iSendCommand(eCommands.SET_TRACKING, New Byte() {B}, 0, TIMEOUT_S, eCommands.SET_TRACKING.ToString)
            End SyncLock
        End Set
    End Property
    Public Property TrackingRate() As DeviceInterface.DriveRates
        Get
            ' Firmware version 180 or lower does not support this command. The same gate is used
            ' for Options, Speed, SideOfPier and ManualMove.
            If (gVersion <= 180) Then
                Throw New PropertyNotImplementedException("TrackingRate", False)
            Else
                Return gCachedTrackingRate
            End If
        End Get
        Set(ByVal value As DeviceInterface.DriveRates)
            If (gVersion <= 180) Then
                Throw New PropertyNotImplementedException("TrackingRate", True)
            Else
                SyncLock SerializationSem
                    gCachedTrackingRate = value
                    ' The DriveRates value is sent as its numeric byte.
                    iSendCommand(eCommands.SET_TRACKING_RATE, New Byte() {CByte(value)}, 0, TIMEOUT_S, eCommands.SET_TRACKING.ToString)
                End SyncLock
            End If
        End Set
    End Property

    '-------------
    Property UTCDate() As Date
        Get

            ' Between mount queries, the time is the PC UTC clock plus the last measured offset.
            ' The mount is asked at most once every 30 minutes.
            If Now < gNextDateUpdate Then Return DateTime.UtcNow + gDateDifference

            Dim A() As Byte
            Dim T As DateTime
            SyncLock SerializationSem
                A = iSendCommand(eCommands.GET_DATETIME, Nothing, 6, TIMEOUT_S, eCommands.GET_DATETIME.ToString)
                ' Captured inside the lock right after the reply, so the offset does not include
                ' lock wait time.
                T = DateTime.UtcNow
            End SyncLock
            If A IsNot Nothing Then
                ' The first 3 bytes are the time of day in tenths of a second. Example: 360000
                ' gives 36,000,000 ms, which is 10:00:00.
                Dim TS As TimeSpan = TimeSpan.FromMilliseconds(iArrayToNumber(A.Take(3).ToArray, eNumber.Unsigned24) * 100) 'unsigned 24 bit number from the 1st 3 bytes
                ' Bytes 3 to 5 are the year offset from 1900, the month and the day.
                Dim DT As DateTime = New Date(1900 + A(3), A(4), A(5), TS.Hours, TS.Minutes, TS.Seconds, TS.Milliseconds)
                gDateDifference = DT - T
                gNextDateUpdate = Now + New TimeSpan(0, 30, 0) 'ASCOM recommends NOT to overcall GET_DATETIME

                Return DT
            End If
        End Get
        Set(ByVal value As Date)
            SyncLock SerializationSem
                ' SET_TIME and SET_DATE take the layout of GET_DATETIME's reply.
                iSendNumber(eCommands.SET_TIME, value.TimeOfDay.TotalMilliseconds \ 100, eNumber.Unsigned24, TIMEOUT_S, eCommands.SET_TIME.ToString)
                iSendCommand(eCommands.SET_DATE, New Byte() {value.Year - 1900, value.Month, value.Day}, 0, TIMEOUT_S, eCommands.SET_DATE.ToString)
                gNextDateUpdate = Now 'the next read asks the mount again
            End SyncLock
        End Set
    End Property

    Public Sub Unpark() 'as well
        SyncLock SerializationSem
            ' Waits up to TIMEOUT_L for a one-byte reply, then restores the RA/Dec display
            ' setting.
            iSendCommand(eCommands.UNPARK, Nothing, 1, TIMEOUT_L, eCommands.UNPARK.ToString)

            ' Show Ra/Dec/Sid under both Compustar II and ASCOM
            iSendNumber(eCommands.SHOW_RADEC, CInt(gShowRADec), eNumber.Unsigned8, TIMEOUT_S, eCommands.SHOW_RADEC.ToString)
        End SyncLock
    End Sub

    '-------------
    Default Public Property Options(ByVal OptNum As eOptions, ByVal Bit As Byte) As Boolean
        Get
            If gVersion <= 180 Then
                Throw New PropertyNotImplementedException("Options", False)
            Else
                ' Reads only the option bytes cached at connect. The mount is not queried.
                Select Case OptNum
                    Case eOptions.[Option]
                        Return ((gCachedOption And (1 << Bit)) <> 0)
                    Case eOptions.Option8
                        Return ((gCachedOption8 And (1 << Bit)) <> 0)
                    Case eOptions.Option9
                        Return ((gCachedOption9 And (1 << Bit)) <> 0)
                    Case Else
                        Throw New InvalidValueException("CompustarOptions")
                End Select
            End If
        End Get
        Set(ByVal Value As Boolean)

            If gVersion <= 180 Then
                Throw New PropertyNotImplementedException("Options", True)
            Else
                ' A bit index above 7 would overlap the bank bits of the command byte.
                If Bit > 7 Then Throw New InvalidValueException("Compustar Option Bit")
                SyncLock SerializationSem
                    Dim R As Byte
                    Select Case OptNum
                        Case eOptions.[Option]
                            If Value Then
                                gCachedOption = (gCachedOption Or (1 << Bit))
                            Else
                                gCachedOption = (gCachedOption And Not (1 << Bit))
                            End If
                            R = 0 'need only bit
                        Case eOptions.Option8
                            If Value Then
                                gCachedOption8 = (gCachedOption8 Or (1 << Bit))
                            Else
                                gCachedOption8 = (gCachedOption8 And Not (1 << Bit))
                            End If
                            R = &H10 'need only bit
                        Case eOptions.Option9
                            If Value Then
                                gCachedOption9 = (gCachedOption9 Or (1 << Bit))
                            Else
                                gCachedOption9 = (gCachedOption9 And Not (1 << Bit))
                            End If
                            R = &H20 'need only bit
                        Case Else
                            Throw New InvalidValueException("Compustar Option")
                    End Select
                    ' The bank is in bits 4 and 5, the bit index in bits 0 to 2, and the new value
                    ' in bit 6. Example: Option8 bit 3 on gives 0x10 Or 3 Or 0x40 = 0x53.
                    R = (R Or Bit)
                    If Value Then
                        R = R Or &H40
                    End If
                    iSendCommand(eCommands.SET_OPTIONS, New Byte() {R}, 0, TIMEOUT_S, eCommands.SET_OPTIONS)
                End SyncLock
            End If


        End Set
    End Property

    '-------------
    Public Property Speed() As eSpeed
        Get
            If (gVersion <= 180) Then
                Throw New PropertyNotImplementedException("Speed", False)
            Else
                Dim X As Integer
                SyncLock SerializationSem
                    X = iGetNumber(eCommands.GET_STATUS2, eNumber.Unsigned8, TIMEOUT_S, eCommands.GET_STATUS2.ToString)
                End SyncLock
                ' Bit 0 of the GET_STATUS2 byte is the speed: 0 is Set and 1 is Slew.
                Return CByte(X And 1)
            End If
        End Get
        Set(ByVal value As eSpeed)
            If gVersion <= 180 Then
                Throw New PropertyNotImplementedException("Speed", True)
            Else
                SyncLock SerializationSem
                    iSendCommand(eCommands.SET_SPEED, New Byte() {value}, 1, TIMEOUT_S, eCommands.SET_SPEED.ToString)
                End SyncLock
            End If
        End Set
    End Property

    '-------------
    ReadOnly Property SideOfPier() As PierSide
        Get
            If (gVersion <= 180) Then
                Throw New PropertyNotImplementedException("SideOfPier", False)
            Else
                Dim X As Integer
                SyncLock SerializationSem
                    X = iGetNumber(eCommands.GET_STATUS2, eNumber.Unsigned8, TIMEOUT_S, eCommands.GET_STATUS2.ToString)
                End SyncLock
                ' Bit 1 of the GET_STATUS2 byte set means pier west.
                If X And 2 Then
                    Return PierSide.pierWest
                Else
                    Return PierSide.pierEast
                End If
            End If
        End Get
    End Property

    '-------------
    '============
    '== Telrad ==
    '============
    Public Enum eDirection As Integer
        North = 0
        South = 1
        East = 2
        West = 3
        None = 4
    End Enum

    Public Sub ManualMove(ByVal Direction As eDirection, ByVal Move As Boolean)

        If gVersion <= 180 Then
            Throw New PropertyNotImplementedException("ManualMove", False)
        Else
            SyncLock SerializationSem
                Select Case Direction
                    Case eDirection.South
                        If Move Then
                            gMMBits = (gMMBits Or bitMMSouth)
                        Else
                            gMMBits = (gMMBits And Not bitMMSouth)
                        End If
                    Case eDirection.North
                        If Move Then
                            gMMBits = (gMMBits Or bitMMNorth)
                        Else
                            gMMBits = (gMMBits And Not bitMMNorth)
                        End If
                    Case eDirection.East
                        If Move Then
                            gMMBits = (gMMBits Or bitMMEast)
                        Else
                            gMMBits = (gMMBits And Not bitMMEast)
                        End If
                    Case eDirection.West
                        If Move Then
                            gMMBits = (gMMBits Or bitMMWest)
                        Else
                            gMMBits = (gMMBits And Not bitMMWest)
                        End If
                End Select
                iUpdateMM()
            End SyncLock
        End If
    End Sub

    Public Sub PulseGuide(ByVal Direction As GuideDirections, ByVal Duration As Integer)
        Dim C As eCommands
        Select Case Direction
            Case GuideDirections.guideEast
                C = eCommands.PULSE_GUIDE_E
            Case GuideDirections.guideWest
                C = eCommands.PULSE_GUIDE_W
            Case GuideDirections.guideNorth
                C = eCommands.PULSE_GUIDE_N
            Case Else
                C = eCommands.PULSE_GUIDE_S
        End Select
        ' The duration is sent in ms as an unsigned 16-bit number; the mount times the pulse.
        SyncLock SerializationSem
            iSendNumber(C, Duration, eNumber.Unsigned16, TIMEOUT_S, C.ToString)
        End SyncLock
    End Sub

    Public Sub ForceDomeAlign()
        SyncLock SerializationSem
            iSendCommand(eCommands.DOME_ALIGN, Nothing, 0, TIMEOUT_M, eCommands.DOME_ALIGN)
        End SyncLock
    End Sub

    '=====================
    '== privates method ==
    '=====================
    Private Function iGetStatusFlag(ByVal FlagMask As eStatusMask) As Boolean
        Dim B As Byte = iGetNumber(eCommands.GET_STATUS, eNumber.Unsigned8, TIMEOUT_S, eCommands.GET_STATUS.ToString)
        ' True if any bit of the mask is set. PulseGuiding therefore covers either axis.
        Return ((B And FlagMask) <> 0)
    End Function

    Private Sub iConnect(ByVal ComPort As String, ByVal ShowErrorsOnConnect As Boolean)
        AscomSerial = New Utilities.Serial()
        AscomSerial.Speed = BAUD_RATE
        AscomSerial.PortName = ComPort
        AscomSerial.DTREnable = True

        Try : AscomSerial.Connected = True
        Catch pEx As UnauthorizedAccessException
            If ShowErrorsOnConnect Then MsgBox("Port " & ComPort & " in use", MsgBoxStyle.Critical)
            Throw New DriverException("Port " & ComPort & " in use")
        Catch pEx As Exception
            If ShowErrorsOnConnect Then MsgBox("Port " & ComPort & " cannot be opened", MsgBoxStyle.Critical)
            Throw New DriverException("Port " & ComPort & " cannot be opened")
        End Try
        If Not AscomSerial.Connected Then Throw New NotConnectedException
        AscomSerial.ClearBuffers()
        AscomSerial.DTREnable = True

        'Ping and version number

        Try
            ' Nothing is transmitted before this read, so the preamble and 4 version characters
            ' must arrive unprompted within TIMEOUT_L.
            Dim B As Byte() = iGetResponse(4, TIMEOUT_L, "Hello")
            gVersionString = Chr(B(0)) + Chr(B(1)) + Chr(B(2)) + Chr(B(3))
            ' The version number skips the second character. Example: "2.03" gives 203. If parsing
            ' fails, gVersion stays 0 and every feature gated on > 180 is refused.
            Integer.TryParse(Chr(B(0)) + Chr(B(2)) + Chr(B(3)), gVersion)

            Dim I As Integer

            'SITE_LATITUDE & SITE_LONGITUDE
            I = iGetNumber(eCommands.GET_SITE_LAT, eNumber.Signed16, TIMEOUT_S, eCommands.GET_SITE_LAT.ToString)
            ' Latitude arrives in arc minutes. Example: -2130 gives -35.5.
            gCachedLatitude = (I / 60)

            I = iGetNumber(eCommands.GET_SITE_LONG, eNumber.Unsigned16, TIMEOUT_S, eCommands.GET_SITE_LONG.ToString)
            gCachedLongitude = (I / 60)

            ' The controller stores longitude as 0..360 degrees in minutes, measured westward.
            ' Example: 7200 gives 120, reported as -120. 20400 gives 340, reported as +20.
            If gCachedLongitude > 180 Then
                gCachedLongitude = 360 - gCachedLongitude
            Else
                gCachedLongitude = -gCachedLongitude
            End If

            If gVersion > 180 Then
                gCachedTrackingRate = iGetNumber(eCommands.GET_TRACKING_RATE, eNumber.Unsigned8, TIMEOUT_S, eCommands.GET_SITE_LONG.ToString)
            Else
                gCachedTrackingRate = 0
            End If

            If (gVersion > 180) Then
                Dim R() As Byte = iSendCommand(eCommands.GET_OPTIONS, Nothing, 4, TIMEOUT_S, eCommands.GET_OPTIONS.ToString)
                gCachedOption = R(0)
                gCachedOption8 = R(1)
                gCachedOption9 = R(2)
                gCachedOptionX = R(3)
            Else
                gCachedOption = 0
                gCachedOption8 = 0
                gCachedOption9 = 0
                gCachedOptionX = 0
            End If

            ' Tracking is assumed on at connect. It is not read from the mount.
            gCachedIsTracking = True

            ' A date in the past forces the first UTCDate read to query the mount.
            gNextDateUpdate = CDate("01/01/00")

            'MTU
            gMMBits = 0
            gMMZeroCounts = 0


        Catch pEx As Exception
            ' The port is closed before rethrowing. Connect then never sets gConnections, so the
            ' next Connect retries the full open.
            AscomSerial.DTREnable = False
            AscomSerial.Connected = False

            Throw
        End Try

    End Sub

    Private Shared Function iGetResponse(ByVal ResponseLength As Integer, ByVal TimeoutMs As Integer, ByVal OpDesc As String) As Byte()

        Dim B() As Byte
        Try
            AscomSerial.ReceiveTimeoutMs = TimeoutMs
            ' Every reply starts with the 2-byte preamble, so even a zero-length response waits
            ' for the acknowledgment.
            B = AscomSerial.ReceiveCountedBinary(Preambolo.Length + ResponseLength)
        Catch exTimeout As TimeoutException
            Throw New DriverException(DriverExceptionMsgCommTimeout)
        Catch ex As Exception
            Throw New DriverException(DriverExceptionMsgCommError)
        End Try
        If B.Length <> (Preambolo.Length + ResponseLength) Then Throw New DriverException(DriverExceptionMsgCommError)
        Dim P As String = Chr(B(0)) & Chr(B(1))
        ' "PC" means success and the payload is returned without the preamble. "PE" is an error
        ' reported by the controller.
        Select Case P
            Case Preambolo
                Return B.Skip(Preambolo.Length).ToArray
            Case "PE" 'compustar error
                Throw New DriverException(DriverExceptionMsgCompustarError)
            Case Else 'shouldn't happen
                Throw New DriverException(DriverExceptionMsgCommError)
        End Select
    End Function

    ''' <summary>
    ''' Sends one byte and expects the same byte echoed within 100 ms. It returns False on an error
    ''' or a mismatched echo instead of throwing, and callers turn False into a DriverException.
    ''' </summary>
    Private Shared Function iSendByte(ByVal B As Byte) As Boolean
        Try
            AscomSerial.ReceiveTimeoutMs = 100
            AscomSerial.Transmit(Chr(B))
        Catch ex As Exception
            Return False
        End Try

        Dim C As Byte
        Try
            AscomSerial.ReceiveTimeoutMs = 100
            C = AscomSerial.ReceiveByte
        Catch ex As Exception
            Return False
        End Try
        Return (C = B)
    End Function

    'Provides and basic interface to send a command and retrieve an answer (sync)
    Private Shared Function iSendCommand(ByVal Command As eCommands, ByRef Params() As Byte, ByVal ResponseLength As Integer, ByVal TimeoutMs As Integer, ByVal OpDesc As String) As Byte()
        Try
            ' Drops stale bytes so an old echo or reply is not taken for this exchange's answer.
            AscomSerial.ClearBuffers()
        Catch ex As Exception
        End Try

        ' A command other than the four cached reads may change the mount: the next read asks it again.
        If iCacheOf(Command) Is Nothing Then iEndCache()

        ' Every command starts with header byte 39, then the command code, then the parameters.
        ' Each byte must come back as an echo before the next is sent.
        If Not iSendByte(39) Then Throw New DriverException(DriverExceptionMsgCommError)
        If Not iSendByte(Command) Then Throw New DriverException(DriverExceptionMsgCommError)

        If Params IsNot Nothing Then
            For I As Integer = 0 To Params.Length - 1
                If Not iSendByte(Params(I)) Then Throw New DriverException(DriverExceptionMsgCommError)
            Next
        End If

        Return iGetResponse(ResponseLength, TimeoutMs, OpDesc)
    End Function

    Private Shared Sub iEndCache()
        gCachedNumRA.DT = Date.MinValue
        gCachedNumDec.DT = Date.MinValue
        gCachedNumStatus.DT = Date.MinValue
        gCachedNumStatus2.DT = Date.MinValue
    End Sub

    Private Shared Function iCacheOf(ByVal Command As eCommands) As sCachedData
        Dim Cache As sCachedData = Nothing
        ' Only these four reads can be served from a cache entry. Every other command always goes
        ' to the mount.
        Select Case Command
            Case eCommands.GET_RA
                Cache = gCachedNumRA
            Case eCommands.GET_DEC
                Cache = gCachedNumDec
            Case eCommands.GET_STATUS
                Cache = gCachedNumStatus
            Case eCommands.GET_STATUS2
                Cache = gCachedNumStatus2
        End Select
        Return Cache
    End Function

    Private Function iGetNumber(ByVal Command As eCommands, ByVal NumberType As eNumber, ByVal TimeoutMs As Integer, ByVal OpDesc As String) As Integer
        Dim Cache As sCachedData = iCacheOf(Command)
        If Cache IsNot Nothing Then
            ' Within CacheLife ms of the last read, and with no other command since, the last value
            ' is returned without serial traffic. A CacheLife of 0 or less never hits the cache.
            If (Now - Cache.DT).TotalMilliseconds < CacheLife Then Return (Cache.Value)
        End If

        ' The byte count requested is the absolute value of the number type.
        Dim A() As Byte = iSendCommand(Command, Nothing, Math.Abs(NumberType), TimeoutMs, OpDesc)
        Dim I As Integer = iArrayToNumber(A, NumberType)
        If Cache IsNot Nothing Then
            Cache.Value = I
            Cache.DT = Now
        End If
        Return (I)
    End Function

    Private Sub iSendNumber(ByVal Command As eCommands, ByVal Parameter As Integer, ByVal ParameterType As eNumber, ByVal TimeoutMs As Integer, ByVal OpDesc As String)
        iSendCommand(Command, iNumberToArray(Parameter, ParameterType), 0, TimeoutMs, OpDesc)
    End Sub

    'Following are used to handle the numeric value, it supports signed/unsigned bit for decimals and VARIABLE length of the numbers!!!!! (1 or 2 or 3, signed or unsigned...)
    'NB: starting from LSB
    'eg. Dec 00 40 00 = 7680 unsigned
    'eg. Dec 80 BF FF = 9223327616 signed, 12 bit only therefore -7680 signed
    Private Function iArrayToNumber(ByRef Array() As Byte, ByVal NumberType As eNumber) As Integer
        ' The reply length must equal the byte count encoded in the eNumber value, or the bytes
        ' would be read at the wrong offsets.
        If (Array.Length <> Math.Abs(NumberType)) Then Throw New InvalidOperationException("Bad Number type!")
        Dim RET As Integer = 0
        Dim I, L As Integer, M As Integer = 1
        If NumberType > 0 Then
            L = NumberType
        Else
            L = -NumberType - 1
        End If
        For I = 0 To L - 1
            RET += Array(I) * M
            M *= &H100
        Next
        If NumberType < 0 AndAlso (Array(L) And 1) Then RET = -RET
        Return (RET)
    End Function

    ''' <summary>
    ''' Inverse of iArrayToNumber. The flag byte is only set to 1 for negative values and its other
    ''' bits stay 0, which lets iSlewToCoords OR extra flags into it.
    ''' </summary>
    Private Function iNumberToArray(ByVal Value As Integer, ByVal NumberType As eNumber) As Byte()
        Dim A(Math.Abs(NumberType) - 1) As Byte
        Dim I, L, V As Integer
        If NumberType > 0 Then
            L = NumberType
        Else
            L = -NumberType - 1
        End If
        ' Only the magnitude is encoded. A magnitude too large for the byte count loses its high
        ' bytes without error.
        V = Math.Abs(Value)
        For I = 0 To L - 1
            A(I) = (V And &HFF)
            V \= &H100
        Next
        If NumberType < 0 AndAlso (Value < 0) Then A(L) = 1
        Return (A)
    End Function

    ' slew the Telescope to the given coordinates.
    ' returns 0 if Ok.
    '         1 if telescope is moving.
    '         2 if target is below horizon.
    Private Function iSlewToCoords(ByVal RA As Double, ByVal Dec As Double, ByVal ApplyRefraction As Boolean, ByVal CheckAlt As Boolean) As Integer
        ' RA is sent in 1/192000 hour (3200 * 60), the same scale RightAscention reads. Example:
        ' 12 h gives 2304000 (0x232800), which fits in 24 bits.
        Dim A() As Byte = iNumberToArray(RA * 3200 * 60, eNumber.Unsigned24)

        ' Dec is sent in 1/7680 degree (128 * 60). Example: -45 gives magnitude 345600 with sign
        ' byte 1.
        Dim B() As Byte = iNumberToArray(Dec * 128 * 60, eNumber.Signed24)
        ' Bits 1 and 2 of the Dec sign byte carry the refraction and altitude-check flags. Bit 0
        ' stays the sign.
        If ApplyRefraction Then B(3) = B(3) Or 2
        If CheckAlt Then B(3) = B(3) Or 4

        ' Seven parameter bytes: 3 for RA, then 4 for Dec. The one-byte reply is the result code.
        B = iSendCommand(eCommands.SLEW_COORD, A.Concat(B).ToArray, 1, TIMEOUT_L, eCommands.SLEW_COORD)
        If B Is Nothing OrElse B.Length <> 1 Then Return (-1)
        Return (B(0))
    End Function

    Private Sub iSync(ByVal RA As Double, ByVal Dec As Double)
        Dim A() As Byte = iNumberToArray(RA * 3200 * 60, eNumber.Unsigned24)
        Dim B() As Byte = iNumberToArray(Dec * 128 * 60, eNumber.Signed24)
        iSendCommand(eCommands.SYNC_COORD, A.Concat(B).ToArray, 0, TIMEOUT_M, eCommands.SYNC_COORD)
    End Sub

    '-------------------

    'MM (MTU or MM calls)
    Private Shared Sub iUpdateMM()
        ' The MM command is built by offsets from MM_OFF (152). South +3 gives MM_DOWN, North +6
        ' gives MM_UP, East +1 gives LEFT and West +2 gives RIGHT. Example: South and East gives
        ' 156, MM_DOWN_LEFT.
        Dim A As Byte = eCommands.MM_OFF 'default

        ' South wins over North, and East over West, when both keys of a pair are held.
        If gMMBits And bitMMSouth Then
            A += &H3 'MM_DOWN
        ElseIf gMMBits And bitMMNorth Then
            A += &H6 'MM_UP
        End If

        If gMMBits And bitMMEast Then
            A += &H1
        ElseIf gMMBits And bitMMWest Then
            A += &H2
        End If

        Dim B As Boolean
        iSendCommand(A, Nothing, 0, TIMEOUT_S, eCommands.MM_OFF)
        ' After all keys are released, MM_OFF is repeated on timer ticks until gMMZeroCounts
        ' reaches 4, which is five MM_OFF sends in all. Then the timer is stopped.
        If A = eCommands.MM_OFF Then
            If (gMMZeroCounts < 4) Then
                gMMZeroCounts += 1
                B = True
            Else
                B = False
            End If
        Else
            B = True 'if any direction key is pressed, re-enable the MM_OFF repetition lenght counter
            gMMZeroCounts = 0
        End If

        ' While any key is held the timer stays on, so the current move command is re-sent on
        ' every tick.
        If gMMTimer.Enabled <> B Then gMMTimer.Enabled = B

    End Sub

    Private Shared Sub gMMTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles gMMTimer.Elapsed
        ' The timer takes the same lock as every command, so its bytes cannot interleave with
        ' another exchange on the port.
        SyncLock SerializationSem
            ' Errors are ignored here, and the timer keeps whatever enabled state it already had.
            Try
                iUpdateMM()
            Catch ex As Exception
                'SHOULD BE ENOUGH FOR THIS POSITION (if the com stops, we should not recover)
            End Try
        End SyncLock
    End Sub


End Class
