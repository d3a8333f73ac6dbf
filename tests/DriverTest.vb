<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test has a mount stand-in of its own on a free loopback port, a profile of its own (not the
''' user's), and the drivers it made disconnected at its end. The mount's console lines, one for
''' each command that changes something, are kept in MountOutput.
''' </summary>
Public MustInherit Class DriverTest
    Implements IDisposable

    Protected Const GuideRateUnit As Double = 1.6384531590413945E-05
    Protected ReadOnly MountOutput As New IO.StringWriter()
    Protected Mount As MountController
    Private ReadOnly Drivers As New List(Of ITelescopeV3)

    Shared Sub New()
        Environment.SetEnvironmentVariable("ASCOM_DIR", IO.Path.Combine(IO.Path.GetTempPath(), "compustar-tests-" & Guid.NewGuid().ToString()))
        ' Opens Windows Forms' display here, before any test starts threads: under Mono, opening it
        ' first on the panel's thread while the mount's threads run now and then fails.
        Using Opened As New Form()
        End Using
    End Sub

    Protected Sub New()
        Console.SetOut(MountOutput)
        Using P As New Utilities.Profile With {.DeviceType = "Telescope"}
            P.Unregister(Telescope.driverID) 'every setting at its default
        End Using
        StartMount("2.10")
        Setting("ShowPanel", False)
        Setting("CacheLife", 0)
    End Sub

    Protected Sub StartMount(ByVal Version As String)
        Mount = New MountController(0, Version)
        Mount.Start()
        Setting("COM Port", "localhost:" & Mount.Port)
    End Sub

    Protected Shared Sub Setting(ByVal Name As String, ByVal Value As Object)
        Using P As New Utilities.Profile With {.DeviceType = "Telescope"}
            P.WriteValue(Telescope.driverID, Name, Value.ToString())
        End Using
    End Sub

    Protected Shared Function ProfileValue(ByVal Name As String) As String
        Using P As New Utilities.Profile With {.DeviceType = "Telescope"}
            Return P.GetValue(Telescope.driverID, Name, "", Nothing)
        End Using
    End Function

    ''' <summary>The driver as a client creates it, by its ProgID.</summary>
    Protected Function NewDriver() As ITelescopeV3
        Dim T As ITelescopeV3 = CreateObject("ASCOM.Compustar.Telescope")
        Drivers.Add(T)
        Return T
    End Function

    Protected Function Connected() As ITelescopeV3
        Dim T As ITelescopeV3 = NewDriver()
        T.Connected = True
        Return T
    End Function

    ''' <summary>How many times the mount received the command with this code.</summary>
    Protected Function Sent(ByVal Code As Integer) As Integer
        Return MountOutput.ToString().Split({vbLf}, StringSplitOptions.None).Count(Function(L) L.StartsWith("command " & Code & " "))
    End Function

    Protected Shared Sub WaitUntil(ByVal Condition As Func(Of Boolean))
        Dim Deadline As Date = Date.UtcNow.AddSeconds(10)
        While Not Condition() AndAlso Date.UtcNow < Deadline
            Thread.Sleep(50)
        End While
        Assert.True(Condition())
    End Sub

    ''' <summary>The first shown form of that type, or Nothing.</summary>
    Protected Shared Function OpenForm(Of F As Form)() As F
        Try
            Return Application.OpenForms.OfType(Of F)().FirstOrDefault(Function(X) X.IsHandleCreated AndAlso X.Visible)
        Catch ex As System.InvalidOperationException 'the list changed while read
            Return Nothing
        End Try
    End Function

    ''' <summary>Opens the setup dialog and answers it from another thread, as a user would.</summary>
    Protected Shared Sub Dialog(ByVal T As ITelescopeV3, ByVal Answer As Action(Of SetupDialogForm))
        Dim User As New Thread(Sub()
                                   Dim F As SetupDialogForm = Nothing
                                   While F Is Nothing
                                       Thread.Sleep(50)
                                       F = OpenForm(Of SetupDialogForm)()
                                   End While
                                   F.Invoke(Sub() Answer(F))
                               End Sub) With {.IsBackground = True}
        User.Start()
        T.SetupDialog()
        User.Join()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each T As ITelescopeV3 In Drivers
            T.Connected = False
            T.Dispose()
        Next
    End Sub
End Class
