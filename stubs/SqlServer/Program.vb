''' <summary>
''' Starts the SQL Server stand-in: SqlServer PORT LOGIN PASSWORD FOLDER.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        If args.Length <> 4 Then
            Console.WriteLine("usage: SqlServer PORT LOGIN PASSWORD FOLDER (a database X is the file FOLDER/X.db)")
            Environment.Exit(2)
        End If
        Dim server As New TdsServer(CInt(args(0)), args(1), args(2), args(3))
        Console.WriteLine("listening on 127.0.0.1," & server.Port)
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module
