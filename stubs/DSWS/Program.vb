' Stand-in for the DSWS data web service: starts the service on 127.0.0.1 at the port given.
' Usage: DSWS.exe [port], 8443 by default.
Module Program

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8443)
        Dim server As New Server(AppDomain.CurrentDomain.BaseDirectory, port)
        Console.WriteLine("DSWS stand-in listening on https://localhost:" & server.Port)
        server.Run()
    End Sub

End Module
