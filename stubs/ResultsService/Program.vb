' Stand-in for the results web service of 008_TorneVo: console host of ResultsServer.
' Usage: ResultsService.exe <folder for received results> [<orders file: orderId;status per line>] [port, default 58008]
Module Program
    Sub Main(args As String())
        If args.Length < 1 Then
            Console.WriteLine("Usage: ResultsService.exe <results folder> [<orders file>] [port]")
            Environment.Exit(2)
        End If
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        Dim port = If(args.Length > 2, CInt(args(2)), 58008)
        Dim srv As New ResultsServer(args(0), If(args.Length > 1, args(1), ""), port)
        srv.Start()
        Console.WriteLine("Results service on http://127.0.0.1:" & port & "/ , results in " & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
