''' <summary>
''' Angle conversions and sidereal time for Telescope's Altitude, Azimuth and SiderealTime.
''' </summary>
Public Class AstroHelper

    Public Shared Function Rad(ByVal Degrees As Double) As Double
        Return Degrees * Math.PI / 180.0
    End Function

    Public Shared Function Deg(ByVal Radians As Double) As Double
        Return Radians * 180.0 / Math.PI
    End Function

    ''' <summary>
    ''' Brings Value into 0 (included) to Range (excluded). Example: Normalize(25, 24) gives 1.
    ''' </summary>
    Public Shared Function Normalize(ByVal Value As Double, ByVal Range As Double) As Double
        Value = Value Mod Range
        If Value < 0 Then Value += Range
        Return Value
    End Function

    ''' <summary>
    ''' Hour angle in degrees, 0 to 360, from the local sidereal time and the right ascension, both in hours.
    ''' </summary>
    Public Shared Function HourAngle(ByVal SiderealTime As Double, ByVal RightAscension As Double) As Double
        Return Normalize(SiderealTime - RightAscension, 24.0) * 15.0
    End Function

    ''' <summary>
    ''' Greenwich mean sidereal time in hours, 0 to 24, for a UTC date.
    ''' </summary>
    Public Shared Function GreenwichSideralTime(ByVal UtcDate As DateTime) As Double
        ' Days since J2000.0 (2000-01-01 12:00 UT) times the sidereal rate of 24.0657... h a day.
        Dim Days As Double = (UtcDate - New DateTime(2000, 1, 1, 12, 0, 0)).TotalDays
        Return Normalize(18.697374558 + 24.06570982441908 * Days, 24.0)
    End Function

End Class
