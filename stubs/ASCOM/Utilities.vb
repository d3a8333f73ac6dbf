' Stand-in for the ASCOM Platform's utilities, which cannot be had here. The serial port is a TCP
' link on this machine, the profile a plain text file per device type and driver, and the trace
' logger a plain text file; all of them live under $ASCOM_DIR (default ~/.ascom).

Namespace Utilities

    Friend Module Folders
        Function Base(ParamArray parts() As String) As String
            Dim root As String = Environment.GetEnvironmentVariable("ASCOM_DIR")
            If String.IsNullOrEmpty(root) Then root = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".ascom")
            Dim folder As String = Path.Combine({root}.Concat(parts).ToArray())
            Directory.CreateDirectory(folder)
            Return folder
        End Function
    End Module

    ''' <summary>The byte link to the mount: PortName is host:port of the mount stand-in.</summary>
    Public Class Serial
        Private client As TcpClient
        Public Property PortName As String
        ''' <summary>
        ''' Speed is a plain Integer here rather than ASCOM's SerialSpeed enumeration. This stub
        ''' never uses Speed or DTREnable, while ASCOM's Serial applies both to the port.
        ''' </summary>
        Public Property Speed As Integer
        Public Property DTREnable As Boolean
        Public Property ReceiveTimeoutMs As Integer = 5000

        Public Property Connected As Boolean
            Get
                Return client IsNot Nothing AndAlso client.Connected
            End Get
            Set(value As Boolean)
                If client IsNot Nothing Then client.Close()
                client = Nothing
                If value Then
                    Dim i As Integer = PortName.LastIndexOf(":"c)
                    If i < 0 Then Throw New IOException("Port name " & PortName & " is not host:port")
                    client = New TcpClient()
                    client.NoDelay = True
                    Try
                        client.Connect(PortName.Substring(0, i), Integer.Parse(PortName.Substring(i + 1)))
                    Catch
                        client = Nothing
                        Throw
                    End Try
                End If
            End Set
        End Property

        Public Sub Transmit(data As String)
            client.Client.Send(data.Select(Function(c) CByte(Asc(c))).ToArray())
        End Sub

        ''' <summary>
        ''' Only discards bytes that have already arrived on the socket, whereas ASCOM's
        ''' ClearBuffers clears the transmit buffer too.
        ''' </summary>
        Public Sub ClearBuffers()
            Dim junk(255) As Byte
            While client.Client.Available > 0
                client.Client.Receive(junk)
            End While
        End Sub

        Public Function ReceiveByte() As Byte
            Return ReceiveCountedBinary(1)(0)
        End Function

        Public Function ReceiveCountedBinary(count As Integer) As Byte()
            Dim result(count - 1) As Byte
            Dim received As Integer = 0
            Dim deadline As Date = Date.UtcNow.AddMilliseconds(ReceiveTimeoutMs)
            While received < count
                Dim left As Double = (deadline - Date.UtcNow).TotalMilliseconds
                If left <= 0 OrElse Not client.Client.Poll(CInt(left * 1000), SelectMode.SelectRead) Then
                    Throw New TimeoutException("Serial receive timed out")
                End If
                Dim n As Integer = client.Client.Receive(result, received, count - received, SocketFlags.None)
                If n = 0 Then Throw New IOException("The port was closed by the other end")
                received += n
            End While
            Return result
        End Function
    End Class

    ''' <summary>Settings of a driver: one "name=value" line each in Profile/DeviceType/driverId.txt;
    ''' Register writes the description on the line "=description".</summary>
    Public Class Profile
        Implements IDisposable
        Private Shared ReadOnly fileLock As New Object
        Public Property DeviceType As String

        Private Function FileOf(driverId As String) As String
            Return Path.Combine(Base("Profile", DeviceType), driverId & ".txt")
        End Function

        Private Function Load(driverId As String) As Dictionary(Of String, String)
            Dim values As New Dictionary(Of String, String)
            If File.Exists(FileOf(driverId)) Then
                For Each line As String In File.ReadAllLines(FileOf(driverId))
                    Dim i As Integer = line.IndexOf("="c)
                    If i >= 0 Then values(line.Substring(0, i)) = line.Substring(i + 1)
                Next
            End If
            Return values
        End Function

        Public Function GetValue(driverId As String, name As String, subKey As String, defaultValue As String) As String
            If subKey <> "" Then name = subKey & "\" & name
            SyncLock fileLock
                Dim values As Dictionary(Of String, String) = Load(driverId)
                Return If(values.ContainsKey(name), values(name), defaultValue)
            End SyncLock
        End Function

        ''' <summary>
        ''' This WriteValue takes no subKey, unlike ASCOM's. To write a value that GetValue reads
        ''' under a subkey, pass a name already prefixed with the subkey and a backslash, e.g.
        ''' "Axis\Rate".
        ''' </summary>
        Public Sub WriteValue(driverId As String, name As String, value As String)
            SyncLock fileLock
                Dim values As Dictionary(Of String, String) = Load(driverId)
                values(name) = value
                File.WriteAllLines(FileOf(driverId), values.Select(Function(v) v.Key & "=" & v.Value))
            End SyncLock
        End Sub

        Public Sub Register(driverId As String, description As String)
            WriteValue(driverId, "", description)
        End Sub

        Public Sub Unregister(driverId As String)
            SyncLock fileLock
                File.Delete(FileOf(driverId))
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Appends timestamped lines to Logs/ASCOM.type.yyyyMMdd.txt (or the given file) while enabled.</summary>
    Public Class TraceLogger
        Private Shared ReadOnly fileLock As New Object
        Private ReadOnly logFile As String
        Public Property Enabled As Boolean

        Public Sub New(logFileName As String, logFileType As String)
            logFile = If(logFileName <> "", logFileName, Path.Combine(Base("Logs"), "ASCOM." & logFileType & "." & Date.Now.ToString("yyyyMMdd") & ".txt"))
        End Sub

        Public Sub LogMessage(identifier As String, message As String)
            If Not Enabled Then Return
            SyncLock fileLock
                File.AppendAllText(logFile, Date.Now.ToString("HH:mm:ss.fff") & " " & identifier.PadRight(25) & " " & message & Environment.NewLine)
            End SyncLock
        End Sub

        Public Sub Dispose()
            Enabled = False
        End Sub
    End Class

    Public Class Util
        Public Function DegreesToDMS(value As Double, degreeSeparator As String, minuteSeparator As String) As String
            Dim seconds As Long = CLng(Math.Abs(value) * 3600)
            Return If(value < 0, "-", "") & (seconds \ 3600).ToString("00") & degreeSeparator & (seconds \ 60 Mod 60).ToString("00") & minuteSeparator & (seconds Mod 60).ToString("00")
        End Function

        Public Function HoursToHMS(value As Double) As String
            Return DegreesToDMS(value, ":", ":")
        End Function

        Public Sub Dispose()
        End Sub
    End Class

End Namespace
