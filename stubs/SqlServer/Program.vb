' The SQL Server stand-in as a program:
'   SqlServer serve DATAFOLDER [PORT]              listens on 127.0.0.1 (port 14330 unless given)
'   SqlServer script DATAFOLDER CATALOG FILE.sql   loads a script into a catalog, creating it, as sqlcmd would
Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length >= 2 AndAlso args(0) = "serve" Then
            Dim server As New TdsServer(args(1), If(args.Length > 2, CInt(args(2)), 14330))
            server.Start()
            Console.WriteLine("SQL Server stand-in on 127.0.0.1," & server.Port & " serving " & server.DataFolder)
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        ElseIf args.Length = 4 AndAlso args(0) = "script" Then
            Call New TdsServer(args(1)).RunScript(args(2), IO.File.ReadAllText(args(3)))
            Return 0
        End If
        Console.Error.WriteLine("usage: SqlServer serve DATAFOLDER [PORT] | script DATAFOLDER CATALOG FILE.sql")
        Return 2
    End Function
End Module
