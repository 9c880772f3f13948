''' <summary>
''' Stand-in for SQL Server: serves the TDS stand-in on 127.0.0.1 at the port given on the
''' command line until it is ended.
''' </summary>
Module Program

    Sub Main(astrArgs As String())
        Dim tsServer As New TdsServer(CInt(astrArgs(0)))
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & tsServer.Port)
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module
