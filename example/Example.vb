' The library's one short example, doing what an installed host program does: it points the RPOS7 product's
' registry value at its own folder, whose localdata.ini names the SQL Server stand-in, creates the data layer,
' prints the settings it read, then runs each SQL statement of its command line on the DBNAME database.
Module Example
    Sub Main(args As String())
        Registry.CurrentUser.CreateSubKey("Software\Evvevo").SetValue("RPOS7PATH", AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c))
        Dim layer As New ConnectedBankingDataLayer.ConnectedBankingDataLayer("RPOS7")
        Console.WriteLine("SQL user:     " & layer.getSqlUserName())
        Console.WriteLine("SQL password: " & layer.getSqlPassword())
        Console.WriteLine("data source:  " & layer.getSqlDataSource())
        Console.WriteLine("application:  " & layer.getApplicationPath())
        Console.WriteLine("trac log:     " & layer.getTracLogPath())
        Console.WriteLine("server path:  " & layer.GetServerPath())
        Dim database = layer.GetLocalDataValue("DBNAME")
        Console.WriteLine("database:     " & database)
        For Each statement In args
            Console.WriteLine("> " & statement)
            Dim table = layer.getDataTable(statement, database)
            If table Is Nothing Then
                Console.WriteLine("failed: see logs/ConnectedBankingDataLayer_log.txt")
                Continue For
            End If
            For Each row As DataRow In table.Rows
                Console.WriteLine(String.Join(" | ", row.ItemArray))
            Next
        Next
    End Sub
End Module
