' Stand-in for the tile, version and catalog servers that TilesOnLine reaches: starts the server on
' 127.0.0.1 at the port given on the command line (0 or none: a free one) and runs until stopped.
Module Program
    Sub Main(ByVal args() As String)
        Dim pServer As New TileServer
        pServer.Start(If(args.Length > 0, CInt(args(0)), 0))
        Console.WriteLine("TileServer listening on 127.0.0.1:" & pServer.Port)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
