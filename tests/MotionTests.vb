''' <summary>
''' Position, slews, sync, park, guiding, tracking, site, date and pier side, each read back from the
''' mount stand-in, which keeps the position and computes its own sidereal time and altitude.
''' </summary>
Public Class MotionTests
    Inherits DriverTest

    ''' <summary>
    ''' This wraps an hour value into 0 to 24 for any input above -24, because VB's Mod keeps the
    ''' sign of the dividend. For example, -2 gives 22 and 25 gives 1.
    ''' </summary>
    Private Shared Function Hours(ByVal Value As Double) As Double
        Return (Value + 24.0) Mod 24.0
    End Function

    <Fact>
    Sub PositionAltitudeAzimuthAndSiderealTime()
        Dim T As ITelescopeV3 = Connected()
        ' The mount starts on its own meridian: its sidereal time and the driver's agree.
        Assert.InRange(Hours(T.SiderealTime - T.RightAscension + 12) - 12, -0.01, 0.01)
        T.SyncToCoordinates(T.SiderealTime, 0)
        Assert.Equal(0.0, T.Declination)
        ' At the site latitude of 45, a star on the meridian at declination 0 stands at 90 - 45 +
        ' 0 = 45 degrees, due south.
        Assert.Equal(45.0, T.Altitude, 1)
        Assert.Equal(180.0, T.Azimuth, 1)
        T.SyncToCoordinates(Hours(T.SiderealTime + 6), 0) 'rising in the east
        ' An RA six hours past sidereal time is an hour angle of -6, where the equator meets the
        ' horizon due east: altitude 0, azimuth 90.
        Assert.Equal(0.0, T.Altitude, 1)
        Assert.Equal(90.0, T.Azimuth, 1)
    End Sub

    <Fact>
    Sub ReadsAreCachedForTheCacheLifeUntilACommandChangesTheMount()
        ' Reads now stay cached for the cache life, which DriverTest sets to 0 for every other
        ' test.
        Setting("CacheLife", 1000)
        Dim T As ITelescopeV3 = Connected()
        Dim Target As Double = Hours(T.SiderealTime + 1)
        Assert.False(T.Slewing)
        T.SlewToCoordinates(Target, 30)
        ' The synchronous slew refreshes the cached position, so the target shows at once.
        Assert.Equal(Target, T.RightAscension, 0.0001)
        T.SlewToCoordinatesAsync(Target, 35)
        ' Slewing was cached as False just before, yet it reads True, so starting a slew drops the
        ' cache.
        Assert.True(T.Slewing)
        T.AbortSlew()
        Assert.False(T.Slewing)
        ' With tracking off the sky turns past the mount, yet reads in a row come from the cache.
        T.Tracking = False
        Dim RA As Double = T.RightAscension
        Thread.Sleep(500)
        ' Both reads fall within the cache life, so the second returns the first's value.
        Assert.Equal(RA, T.RightAscension)
    End Sub

    <Fact>
    Sub SlewToCoordinatesReturnsWhenTheMountIsThere()
        Dim T As ITelescopeV3 = Connected()
        ' The target is one hour east of the meridian, above the horizon at declination 30.
        Dim Target As Double = Hours(T.SiderealTime + 1)
        T.SlewToCoordinates(Target, 30)
        ' The call blocks until the mount arrives, so Slewing is already False.
        Assert.False(T.Slewing)
        Assert.Equal(Target, T.RightAscension, 0.0001)
        Assert.Equal(30.0, T.Declination, 3)
        Assert.Equal(Target, T.TargetRightAscension)
    End Sub

    <Fact>
    Sub SlewToTargetAsyncAndAbortSlew()
        Dim T As ITelescopeV3 = Connected()
        T.TargetRightAscension = T.SiderealTime
        T.TargetDeclination = 40
        T.SlewToTargetAsync()
        ' The async slew returns at once, with Slewing True.
        Assert.True(T.Slewing)
        Thread.Sleep(500)
        T.AbortSlew()
        Assert.False(T.Slewing)
        ' After half a second, the abort leaves the declination between 1 and 39: the slew had
        ' moved but not arrived at 40.
        Assert.InRange(T.Declination, 1.0, 39.0)
    End Sub

    <Fact>
    Sub SlewRefusals()
        Dim T As ITelescopeV3 = Connected()
        Dim RA As Double = T.SiderealTime
        ' 24 hours is out of range, because RA must stay below 24.
        Assert.Throws(Of InvalidValueException)(Sub() T.SlewToCoordinatesAsync(24, 0))
        Assert.Throws(Of InvalidValueException)(Sub() T.SlewToCoordinatesAsync(RA, -90))
        ' At latitude 45, declination -80 never rises above 90 - 45 - 80 = -35 degrees, so it is
        ' refused as too low.
        Assert.Contains("Too low", Assert.Throws(Of InvalidValueException)(Sub() T.SlewToCoordinatesAsync(RA, -80)).Message)
        T.SlewToCoordinatesAsync(RA, 20)
        ' A second slew while one runs is refused.
        Assert.Contains("Already slewing", Assert.Throws(Of ASCOM.InvalidOperationException)(Sub() T.SlewToCoordinatesAsync(RA, 25)).Message)
        T.AbortSlew()
        T.Tracking = False
        ' With tracking off, a slew is refused.
        Assert.Throws(Of ASCOM.InvalidOperationException)(Sub() T.SlewToCoordinatesAsync(RA, 20))
        T.Tracking = True
        T.Park()
        ' The driver that parked refuses at once.
        Assert.Throws(Of ASCOM.InvalidOperationException)(Sub() T.SlewToCoordinatesAsync(RA, 20))
        ' Another client does not know the mount is parked; the mount refuses it.
        Dim Other As ITelescopeV3 = Connected()
        ' This waits until the park has finished, so the mount itself is parked when Other asks.
        WaitUntil(Function() T.AtPark)
        Assert.Throws(Of ParkedException)(Sub() Other.SlewToCoordinatesAsync(RA, 20))
    End Sub

    <Fact>
    Sub SyncToCoordinatesAndTarget()
        Dim T As ITelescopeV3 = Connected()
        T.SyncToCoordinates(23.5, -45.5)
        Assert.Equal(23.5, T.RightAscension, 4)
        Assert.Equal(-45.5, T.Declination, 4)
        T.TargetRightAscension = 1.25
        T.TargetDeclination = 10
        T.SyncToTarget()
        Assert.Equal(1.25, T.RightAscension, 4)
        Assert.Equal(10.0, T.Declination, 4)
    End Sub

    <Fact>
    Sub ParkGoesToThePoleAndRefusesSyncAndGuidingUntilUnpark()
        Dim T As ITelescopeV3 = Connected()
        T.Park()
        WaitUntil(Function() T.AtPark)
        ' Park ends at declination 90, the pole.
        Assert.Equal(90.0, T.Declination)
        Assert.Throws(Of ASCOM.InvalidOperationException)(Sub() T.SyncToCoordinates(1, 1))
        Assert.Throws(Of ASCOM.InvalidOperationException)(Sub() T.PulseGuide(GuideDirections.guideNorth, 100))
        T.Unpark()
        Assert.False(T.AtPark)
        ' After Unpark, the same sync is accepted.
        T.SyncToCoordinates(1, 1)
    End Sub

    <Fact>
    Sub PulseGuideMovesAtTheGuideRate()
        Dim T As ITelescopeV3 = Connected()
        T.SyncToCoordinates(2, 10)
        T.GuideRateDeclination = 0.004 'speed 244, for both axes
        ' 0.004 / GuideRateUnit is about 244.1, which gives speed 244. The RA rate reads back the
        ' same because one speed serves both axes.
        Assert.Equal(244 * GuideRateUnit, T.GuideRateRightAscension, 12)
        T.PulseGuide(GuideDirections.guideNorth, 1000)
        Assert.True(T.IsPulseGuiding)
        ' Read while the pulse still runs, the declination already shows the full one-second move
        ' at speed 244.
        Assert.Equal(10 + 244 * GuideRateUnit, T.Declination, 3)
        WaitUntil(Function() Not T.IsPulseGuiding)
        T.PulseGuide(GuideDirections.guideWest, 1000)
        ' Guiding west lowers RA, and dividing the degree rate by 15 turns it into hours.
        Assert.Equal(2 - 244 * GuideRateUnit / 15, T.RightAscension, 5)
        T.GuideRateRightAscension = 1 'more than the mount can do
        ' 1 degree a second would be about 61,000 units, so the speed stops at 255.
        Assert.Equal(255 * GuideRateUnit, T.GuideRateDeclination, 12)
    End Sub

    <Fact>
    Sub TrackingAndTrackingRates()
        Dim T As ITelescopeV3 = Connected()
        ' The three rates come back in exactly this order.
        Assert.Equal(New DriveRates() {DriveRates.driveSidereal, DriveRates.driveLunar, DriveRates.driveSolar}, T.TrackingRates.Cast(Of DriveRates)().ToArray())
        T.TrackingRate = DriveRates.driveLunar
        T.Connected = False
        T.Connected = True 'read back from the mount
        Assert.Equal(DriveRates.driveLunar, T.TrackingRate)
        ' King rate is not among the three offered, so it is refused.
        Assert.Throws(Of InvalidValueException)(Sub() T.TrackingRate = DriveRates.driveKing)
        ' With tracking off the sky turns past the mount: RA grows by a sidereal second a second.
        T.Tracking = False
        Assert.False(T.Tracking)
        Dim RA As Double = T.RightAscension
        Thread.Sleep(1000)
        ' One second with tracking off adds about 1.0027 / 3600 ≈ 0.000279 hours of RA, and the
        ' range allows for timing.
        Assert.InRange(T.RightAscension - RA, 0.00025, 0.00035)
        T.Tracking = True
        RA = T.RightAscension
        Thread.Sleep(500)
        ' With tracking back on, the mount follows the sky, so RA holds still.
        Assert.Equal(RA, T.RightAscension)
    End Sub

    <Fact>
    Sub SiteAndDateRoundTripThroughTheMount()
        Dim T As ITelescopeV3 = Connected()
        T.SiteLatitude = -33.5
        T.SiteLongitude = -120.25
        Assert.Equal(-33.5, T.SiteLatitude)
        Assert.Equal(-120.25, T.SiteLongitude)
        T.Connected = False
        T.Connected = True 'read back from the mount
        Assert.Equal(-33.5, T.SiteLatitude)
        Assert.Equal(-120.25, T.SiteLongitude)
        T.SiteLongitude = 20
        Assert.Equal(20.0, T.SiteLongitude)
        ' A latitude beyond 90 is refused.
        Assert.Throws(Of InvalidValueException)(Sub() T.SiteLatitude = 91)

        Dim Other As ITelescopeV3 = Connected()
        Dim Moment As New Date(2020, 5, 6, 7, 8, 9)
        T.UTCDate = Moment
        ' The mount's clock may run on by up to two seconds between setting and reading, but it
        ' never reads earlier than the value set.
        Assert.InRange((T.UTCDate - Moment).TotalSeconds, 0, 2)
        Assert.InRange((Other.UTCDate - Moment).TotalSeconds, 0, 2) 'one mount clock for every client
    End Sub

    <Fact>
    Sub SideOfPierFollowsTheHourAngle()
        Dim T As ITelescopeV3 = Connected()
        ' Sidereal time minus 2 is an hour angle of +2, which this mount reports as pierEast.
        T.SyncToCoordinates(Hours(T.SiderealTime - 2), 20) 'west of the meridian
        Assert.Equal(PierSide.pierEast, T.SideOfPier)
        ' Two hours east of the meridian gives pierWest.
        T.SyncToCoordinates(Hours(T.SiderealTime + 2), 20)
        Assert.Equal(PierSide.pierWest, T.SideOfPier)
        ' Side of pier can be read but not set.
        Assert.Throws(Of PropertyNotImplementedException)(Sub() T.SideOfPier = PierSide.pierEast)
    End Sub
End Class
