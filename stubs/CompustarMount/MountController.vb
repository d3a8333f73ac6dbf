' Stand-in for the Compustar mount controller, which cannot be had here. It listens on 127.0.0.1,
' serves one connection at a time and keeps its state while it runs. Every byte is echoed; a
' command is byte 39, the command code and its parameter bytes, answered by "PC" and the reply
' bytes ("PE" for a code it does not know); any other byte outside a command stops every motion.
' Position, slews, manual moves and pulse guides follow the clock; sidereal time and altitude are
' computed here, independently of the driver.

Public Class MountController
    Private Const SlewSeconds As Double = 2.0
    Private Const GuideRateDegSec As Double = 1.6384531590413945E-05
    Private Const SiderealRate As Double = 1.00273790935
    Private Shared ReadOnly ManualRates() As Double = {0.25, 4.0} 'deg/s at Set and Slew speed
    ' Parameter bytes of each command code that has any.
    Private Shared ReadOnly ParameterCounts As New Dictionary(Of Integer, Integer) From {
        {128, 2}, {129, 3}, {130, 3}, {131, 3}, {132, 1}, {133, 7}, {134, 7}, {139, 1}, {140, 1},
        {141, 2}, {142, 2}, {143, 2}, {144, 2}, {147, 1}, {149, 1}, {151, 1}}

    Private ReadOnly Version As String
    Private ReadOnly Listener As TcpListener
    Private ReadOnly StateLock As New Object

    ' Position (RA hours, Dec degrees) at LastUpdate; site in arc minutes, longitude westward.
    Private Ra, Dec As Double
    Private LatitudeMinutes As Integer = 45 * 60
    Private LongitudeMinutes As Integer = (360 - 9) * 60
    Private ClockOffset As TimeSpan
    Private LastUpdate As Date = Date.UtcNow
    Private Tracking As Boolean = True
    Private Parked, Parking As Boolean
    Private SlewFrom(), SlewTo() As Double
    Private SlewStart As Date
    Private MoveRa, MoveDec As Integer 'manual move direction: -1, 0 or +1
    Private PulseEndRa, PulseEndDec As Date
    Private GuideSpeed As Byte = 128
    Private ShowRaDec As Byte
    Private Options(3) As Byte
    Private TrackingRate As Byte
    Private Speed As Byte

    Public Sub New(ByVal Port As Integer, ByVal Version As String)
        Me.Version = Version
        Listener = New TcpListener(IPAddress.Loopback, Port)
        Ra = LocalSiderealTime(Clock())
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>Starts listening and serves connections one after another on a background thread.</summary>
    Public Sub Start()
        Listener.Start()
        Dim T As New Thread(AddressOf Serve)
        T.IsBackground = True
        T.Start()
    End Sub

    Private Sub Serve()
        Do
            Using Client As TcpClient = Listener.AcceptTcpClient()
                Client.NoDelay = True 'each echo goes out at once
                Try
                    Converse(Client.Client)
                Catch ex As SocketException
                End Try
            End Using
        Loop
    End Sub

    Private Sub Converse(ByVal S As Socket)
        ' A controller that restarts when its port opens greets after about half a second.
        Thread.Sleep(500)
        S.Send(Text.Encoding.ASCII.GetBytes("PC" & Version))
        Dim Command As List(Of Byte) = Nothing
        Dim B(0) As Byte
        While S.Receive(B) = 1
            S.Send(B)
            If Command IsNot Nothing Then
                Command.Add(B(0))
                Dim Count As Integer = 0
                ParameterCounts.TryGetValue(Command(0), Count)
                If Command.Count = Count + 1 Then
                    S.Send(Execute(Command(0), Command.Skip(1).ToArray()))
                    Command = Nothing
                End If
            ElseIf B(0) = 39 Then
                Command = New List(Of Byte)
            Else
                SyncLock StateLock
                    StopMotion()
                End SyncLock
            End If
        End While
    End Sub

    Private Function Clock() As Date
        Return Date.UtcNow + ClockOffset
    End Function

    Private Function LocalSiderealTime(ByVal Utc As Date) As Double
        Dim DaysSinceJ2000 As Double = Utc.ToOADate() - 36526.5
        Dim Degrees As Double = 280.46061837 + 360.98564736629 * DaysSinceJ2000 - LongitudeMinutes / 60.0
        Return Wrap(Degrees / 15.0, 24.0)
    End Function

    Private Shared Function Wrap(ByVal Value As Double, ByVal Range As Double) As Double
        Return Value - Range * Math.Floor(Value / Range)
    End Function

    Private Function AltitudeOf(ByVal RaHours As Double, ByVal DecDegrees As Double) As Double
        Dim ToRad As Double = Math.PI / 180
        Dim HourAngle As Double = (LocalSiderealTime(Clock()) - RaHours) * 15 * ToRad
        Dim Lat As Double = LatitudeMinutes / 60.0 * ToRad
        Return Math.Asin(Math.Sin(Lat) * Math.Sin(DecDegrees * ToRad) + Math.Cos(Lat) * Math.Cos(DecDegrees * ToRad) * Math.Cos(HourAngle)) / ToRad
    End Function

    ''' <summary>Brings the position up to now: slews, manual moves and, with tracking off, the sky's drift.</summary>
    Private Sub Update()
        Dim Now As Date = Date.UtcNow
        Dim Seconds As Double = (Now - LastUpdate).TotalSeconds
        LastUpdate = Now
        If SlewTo IsNot Nothing Then
            Dim Done As Double = Math.Min(1.0, (Now - SlewStart).TotalSeconds / SlewSeconds)
            Ra = Wrap(SlewFrom(0) + (SlewTo(0) - SlewFrom(0)) * Done, 24.0)
            Dec = SlewFrom(1) + (SlewTo(1) - SlewFrom(1)) * Done
            If Done < 1.0 Then Return
            SlewTo = Nothing
            If Parking Then
                Parking = False
                Parked = True
                Tracking = False
            End If
        End If
        Dim Rate As Double = ManualRates(Speed) * Seconds
        Ra = Wrap(Ra + MoveRa * Rate / 15.0, 24.0)
        Dec = Math.Max(-90.0, Math.Min(90.0, Dec + MoveDec * Rate))
        If Not Tracking Then Ra = Wrap(Ra + Seconds * SiderealRate / 3600.0, 24.0)
    End Sub

    Private Sub StartSlew(ByVal RaHours As Double, ByVal DecDegrees As Double)
        SlewFrom = {Ra, Dec}
        ' The shorter way round in RA.
        SlewTo = {Ra + Wrap(RaHours - Ra + 12.0, 24.0) - 12.0, DecDegrees}
        SlewStart = Date.UtcNow
    End Sub

    Private Sub StopMotion()
        Update()
        SlewTo = Nothing
        Parking = False
        MoveRa = 0
        MoveDec = 0
        PulseEndRa = Date.UtcNow
        PulseEndDec = Date.UtcNow
    End Sub

    Private Shared Function Number(ByVal P() As Byte, ByVal Start As Integer, ByVal Count As Integer, Optional ByVal Signed As Boolean = False) As Integer
        Dim Value As Integer = 0
        For I As Integer = Count - 1 To 0 Step -1
            Value = Value * 256 + P(Start + I)
        Next
        If Signed AndAlso (P(Start + Count) And 1) <> 0 Then Value = -Value
        Return Value
    End Function

    Private Shared Function Bytes(ByVal Value As Long, ByVal Count As Integer, Optional ByVal Signed As Boolean = False) As Byte()
        Dim Result As New List(Of Byte)
        Dim Magnitude As Long = Math.Abs(Value)
        For I As Integer = 1 To Count
            Result.Add(CByte(Magnitude And 255))
            Magnitude \= 256
        Next
        If Signed Then Result.Add(If(Value < 0, 1, 0))
        Return Result.ToArray()
    End Function

    Private Function Execute(ByVal Code As Byte, ByVal P() As Byte) As Byte()
        If Code >= 128 AndAlso Code <> 138 AndAlso Code <> 146 AndAlso Code <> 148 AndAlso Code <> 150 Then
            Console.WriteLine("command {0} {1}", Code, String.Join(" ", P))
        End If
        Dim Reply As Byte() = {}
        SyncLock StateLock
            Update()
            Dim Now As Date = Date.UtcNow
            Select Case Code
                Case 0 'GET_RA
                    Reply = Bytes(CLng(Ra * 192000) Mod (24 * 192000), 3)
                Case 1 'GET_DEC
                    Reply = Bytes(CLng(Dec * 7680), 3, True)
                Case 2 'GET_SITE_LONG
                    Reply = Bytes(LongitudeMinutes, 2)
                Case 3 'GET_SITE_LAT
                    Reply = Bytes(LatitudeMinutes, 2, True)
                Case 4 'GET_DATETIME
                    Dim C As Date = Clock()
                    Reply = Bytes(CLng(C.TimeOfDay.TotalMilliseconds) \ 100, 3).Concat({CByte(C.Year - 1900), CByte(C.Month), CByte(C.Day)}).ToArray()
                Case 128 'SET_SITE_LONG
                    LongitudeMinutes = Number(P, 0, 2) Mod (360 * 60)
                Case 129 'SET_SITE_LAT
                    LatitudeMinutes = Number(P, 0, 2, True)
                Case 130 'SET_TIME
                    ClockOffset = Clock().Date.AddMilliseconds(Number(P, 0, 3) * 100.0) - Date.UtcNow
                Case 131 'SET_DATE
                    ClockOffset = New Date(1900 + P(0), P(1), P(2)) + Clock().TimeOfDay - Date.UtcNow
                Case 132 'SHOW_RADEC
                    ShowRaDec = P(0)
                Case 133 'SLEW_COORD
                    Dim TargetRa As Double = Number(P, 0, 3) / 192000.0
                    Dim TargetDec As Double = Number(P, 3, 3, True) / 7680.0
                    If Parked Then
                        Reply = {2}
                    ElseIf SlewTo IsNot Nothing Then
                        Reply = {3}
                    ElseIf (P(6) And 4) <> 0 AndAlso AltitudeOf(TargetRa, TargetDec) < 0 Then
                        Reply = {1}
                    Else
                        StartSlew(TargetRa, TargetDec)
                        Reply = {0}
                    End If
                Case 134 'SYNC_COORD
                    Ra = Number(P, 0, 3) / 192000.0
                    Dec = Number(P, 3, 3, True) / 7680.0
                Case 136 'PARK: to the pole of the site's hemisphere
                    StartSlew(LocalSiderealTime(Clock()), If(LatitudeMinutes < 0, -90.0, 90.0))
                    Parking = True
                    Reply = {0}
                Case 137 'UNPARK
                    Parked = False
                    Tracking = True
                    Reply = {0}
                Case 138 'GET_STATUS
                    Dim Status As Integer = If(MoveRa <> 0, 1, 0) Or If(MoveDec <> 0, 2, 0)
                    If SlewTo IsNot Nothing Then Status = Status Or 3 Or 32
                    If Parking Then Status = Status Or 4
                    If Parked Then Status = Status Or 8
                    If Tracking Then Status = Status Or 16
                    If Now < PulseEndRa Then Status = Status Or 64
                    If Now < PulseEndDec Then Status = Status Or 128
                    Reply = {CByte(Status)}
                Case 139 'SET_TRACKING
                    Tracking = P(0) <> 0
                Case 140 'SET_GUIDESPEED
                    GuideSpeed = P(0)
                Case 141 To 144 'PULSE_GUIDE_E, W, N, S
                    Dim Milliseconds As Integer = Number(P, 0, 2)
                    Dim Degrees As Double = GuideSpeed * GuideRateDegSec * Milliseconds / 1000.0
                    If Code <= 142 Then
                        Ra = Wrap(Ra + If(Code = 141, Degrees, -Degrees) / 15.0, 24.0)
                        PulseEndRa = Now.AddMilliseconds(Milliseconds)
                    Else
                        Dec += If(Code = 143, Degrees, -Degrees)
                        PulseEndDec = Now.AddMilliseconds(Milliseconds)
                    End If
                Case 146 'GET_OPTIONS
                    Reply = Options.ToArray()
                Case 147 'SET_OPTIONS: bank in bits 4-5, bit index in bits 0-2, value in bit 6
                    Dim Bank As Integer = (P(0) >> 4) And 3
                    Dim Mask As Byte = CByte(1 << (P(0) And 7))
                    Options(Bank) = If((P(0) And &H40) <> 0, Options(Bank) Or Mask, Options(Bank) And Not Mask)
                Case 148 'GET_TRACKING_RATE
                    Reply = {TrackingRate}
                Case 149 'SET_TRACKING_RATE
                    TrackingRate = P(0)
                Case 150 'GET_STATUS2: speed, and pier west while the position is east of the meridian
                    Dim HourAngle As Double = Wrap(LocalSiderealTime(Clock()) - Ra + 12.0, 24.0) - 12.0
                    Reply = {CByte(Speed Or If(HourAngle < 0, 2, 0))}
                Case 151 'SET_SPEED: Set, Slew or Toggle
                    Speed = If(P(0) = 2, 1 - Speed, P(0) And 1)
                    Reply = {Speed}
                Case 152 To 160 'MM_OFF, then LEFT (east), RIGHT (west), DOWN (south) and UP (north) alone or together
                    Dim Offset As Integer = Code - 152
                    MoveRa = {0, 1, -1}(Offset Mod 3)
                    MoveDec = {0, -1, 1}(Offset \ 3)
                Case 161 'DOME_ALIGN: there is no dome
                Case Else
                    Return Text.Encoding.ASCII.GetBytes("PE")
            End Select
        End SyncLock
        Return Text.Encoding.ASCII.GetBytes("PC").Concat(Reply).ToArray()
    End Function

End Class
