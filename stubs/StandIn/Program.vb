' Stand-in for the music service and the update site, which can't be had here: the command-line
' start of StandInServer.
Module Program
    ''' <summary>
    ''' StandIn.exe PORT [blocked]: serves as an HTTP proxy on 127.0.0.1:PORT until Enter is
    ''' pressed (for good when it runs without input); with blocked, grooveshark.com answers
    ''' with the GEMA page.
    ''' </summary>
    Sub Main(ByVal args As String())
        Dim server = StandInServer.Start(CInt(args(0)), args.Length > 1 AndAlso args(1) = "blocked")
        Console.WriteLine("Stand-in listening on 127.0.0.1:" & server.Port)
        If Console.ReadLine() Is Nothing Then Threading.Thread.Sleep(Threading.Timeout.Infinite)
        server.Stop()
    End Sub
End Module
