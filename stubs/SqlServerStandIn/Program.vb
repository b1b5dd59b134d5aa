' Stand-in for SQL Server, for running XAPI where no SQL Server can be had.
' Start: mono SqlServerStandIn.exe PORT DATABASE-FILE [SCRIPT-TO-RUN-FIRST]
Module Program

    Sub Main(ByVal Args() As String)
        If Args.Length < 2 Then
            Console.WriteLine("usage: SqlServerStandIn.exe PORT DATABASE-FILE [SCRIPT-TO-RUN-FIRST]")
            Environment.Exit(2)
        End If
        Dim oServer As New StandInServer(CInt(Args(0)), Args(1))
        If Args.Length > 2 Then oServer.RunScript(File.ReadAllText(Args(2)))
        oServer.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & oServer.Port.ToString & ", database " & Args(1))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
