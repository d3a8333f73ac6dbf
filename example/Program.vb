' An ASCOM client's part: creates the driver by its ProgID and drives it late-bound, one command a
' line from standard input until it ends:
'   get NAME [INDEX...]        set NAME [INDEX...] VALUE        call NAME [ARGS...]
'   register                   unregister
' A line that starts with "protocol" addresses the driver's CompustarProtocol instead, e.g.
' "protocol set Options 1 3 True".

Module Program
    Sub Main()
        Dim Driver As Object
        Try
            Driver = CreateObject("ASCOM.Compustar.Telescope")
        Catch ex As Exception
            Driver = New ASCOM.Compustar.Telescope()
        End Try
        Dim Protocol As New ASCOM.Compustar.CompustarProtocol()
        Dim Line As String = Console.ReadLine()
        While Line IsNot Nothing
            Dim Words As List(Of String) = Line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).ToList()
            Dim Target As Object = Driver
            If Words.Count > 0 AndAlso Words(0) = "protocol" Then
                Target = Protocol
                Words.RemoveAt(0)
            End If
            Try
                Dim Args() As Object = Words.Skip(2).ToArray()
                Select Case If(Words.Count > 0, Words(0), "")
                    Case "get"
                        Show(CallByName(Target, Words(1), CallType.Get, Args))
                    Case "set"
                        CallByName(Target, Words(1), CallType.Let, Args)
                        Show(Nothing)
                    Case "call"
                        Show(CallByName(Target, Words(1), CallType.Method, Args))
                    Case "register"
                        ASCOM.Compustar.Telescope.RegisterASCOM(Driver.GetType())
                        Show(Nothing)
                    Case "unregister"
                        ASCOM.Compustar.Telescope.UnregisterASCOM(Driver.GetType())
                        Show(Nothing)
                    Case ""
                    Case Else
                        Console.WriteLine("unknown command: " & Line)
                End Select
            Catch ex As Exception
                Console.WriteLine(ex.GetType().FullName & ": " & ex.Message)
            End Try
            Line = Console.ReadLine()
        End While
        Driver.Dispose()
    End Sub

    Private Sub Show(ByVal Result As Object)
        If Result Is Nothing Then
            Console.WriteLine("ok")
        ElseIf TypeOf Result Is IEnumerable AndAlso Not TypeOf Result Is String Then
            Console.WriteLine("[" & String.Join(", ", CType(Result, IEnumerable).Cast(Of Object)) & "]")
        ElseIf TypeOf Result Is Date Then
            Console.WriteLine(CDate(Result).ToString("yyyy-MM-dd HH:mm:ss"))
        Else
            Console.WriteLine(Convert.ToString(Result, Globalization.CultureInfo.InvariantCulture))
        End If
    End Sub
End Module
