' Stand-in for the Compustar mount controller, which cannot be had here.
' Usage: CompustarMount.exe [port] [version], e.g. CompustarMount.exe 4030 2.10

Module Program
    Sub Main(ByVal Args() As String)
        Dim Port As Integer = If(Args.Length > 0, Integer.Parse(Args(0)), 4030)
        Dim Version As String = If(Args.Length > 1, Args(1), "2.10")
        Dim Mount As New MountController(Port, Version)
        Mount.Start()
        Console.WriteLine("Compustar mount stand-in, version {0}, listening on 127.0.0.1:{1}", Version, Mount.Port)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
