''' <summary>
''' The drive rates that the TrackingRate setter accepts.
''' </summary>
Public Class TrackingRates
    Implements ITrackingRates

    ''' <summary>
    ''' Lists sidereal, lunar and solar but not driveKing, so Count is 3 and the enumerator yields
    ''' those three values in this order.
    ''' </summary>
    Private ReadOnly Rates() As DriveRates = {DriveRates.driveSidereal, DriveRates.driveLunar, DriveRates.driveSolar}

    Public ReadOnly Property Count As Integer Implements ITrackingRates.Count
        Get
            Return Rates.Length
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Rates.GetEnumerator()
    End Function

End Class
