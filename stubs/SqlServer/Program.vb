' A stand-in for SQL Server.
Module Program
    Sub Main(args As String())
        Console.WriteLine(GetType(NpgsqlConnection).Assembly.FullName)
    End Sub
End Module
