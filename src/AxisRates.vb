''' <summary>
''' The rates at which an axis can be moved: none, as CanMoveAxis is False for every axis.
''' </summary>
Public Class AxisRates
    Implements IAxisRates

    Private ReadOnly Rates As New List(Of Object)

    Public Sub New(ByVal Axis As TelescopeAxes)
    End Sub

    Public ReadOnly Property Count As Integer Implements IAxisRates.Count
        Get
            Return Rates.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Rates.GetEnumerator()
    End Function

End Class
