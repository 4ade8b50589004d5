' Stand-in for the lab peer of 007_TelreNix and 002_HELUPU: console host of LabPeerServer.
' Usage: LabPeer.exe <port> <folder for received messages> [accept|partial|refuse]
Module Program
    Sub Main(args As String())
        If args.Length < 2 Then
            Console.WriteLine("Usage: LabPeer.exe <port> <folder> [accept|partial|refuse]")
            Environment.Exit(2)
        End If
        Dim srv As New LabPeerServer(CInt(args(0)), args(1), If(args.Length > 2, args(2), "accept"))
        srv.Start()
        Console.WriteLine("Lab peer on 127.0.0.1:" & args(0) & ", mode " & srv.Mode & ", messages in " & args(1))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
