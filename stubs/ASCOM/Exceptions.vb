' Stand-in for the ASCOM Platform's exceptions, which cannot be had here.

Public Class DriverException
    Inherits System.Exception
    ''' <summary>
    ''' The ASCOM exceptions set a distinct error number as their HResult for COM clients; these
    ''' stubs set none, so a caller can tell them apart only by type and message.
    ''' </summary>
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class NotConnectedException
    Inherits DriverException
    Public Sub New()
        MyBase.New("Not connected")
    End Sub
    Public Sub New(message As String)
        MyBase.New(message & ": not connected")
    End Sub
End Class

Public Class InvalidValueException
    Inherits DriverException
    Public Sub New(propertyOrMethod As String)
        MyBase.New("Invalid value for " & propertyOrMethod)
    End Sub
    Public Sub New(propertyOrMethod As String, value As String, range As String)
        MyBase.New(propertyOrMethod & ": " & value & " is not in the range " & range)
    End Sub
End Class

Public Class InvalidOperationException
    Inherits DriverException
    Public Sub New()
        MyBase.New("Invalid operation")
    End Sub
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class PropertyNotImplementedException
    Inherits DriverException
    Public Sub New(propertyName As String, accessorSet As Boolean)
        MyBase.New(propertyName & IIf(accessorSet, " Set", " Get") & " is not implemented")
    End Sub
End Class

Public Class MethodNotImplementedException
    Inherits DriverException
    Public Sub New(method As String)
        MyBase.New(method & " is not implemented")
    End Sub
End Class

Public Class ActionNotImplementedException
    Inherits DriverException
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class ParkedException
    Inherits DriverException
    Public Sub New()
        MyBase.New("The telescope is parked")
    End Sub
End Class
