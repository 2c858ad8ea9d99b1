' Stand-in for the QuareTor server (epg-server.tvguide.example, www.tvguide.example), which can't be
' had here: this console program runs StandInServer on 127.0.0.1.
' Usage: QuareTorServer.exe [--port 8080] [--data <folder>]
Imports System.Threading

Module Program
    Sub Main(args As String())
        Dim port As Integer = 8080
        Dim data As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "QuareTorServer")
        For i As Integer = 0 To args.Length - 2
            If args(i) = "--port" Then port = CInt(args(i + 1))
            If args(i) = "--data" Then data = args(i + 1)
        Next
        Dim server As New StandInServer(data, port)
        server.Start()
        Console.WriteLine("QuareTor server stand-in on 127.0.0.1:{0}, data in {1}", server.Port, data)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
