' The caller's part: with localdata.ini beside it (product ""), it makes its database through the SQL Server stand-in
' from schema.sql and sample.sql, then prints the messages for the day given and the store's address.
' Run from the README, which starts the stand-in in this folder: mono example.exe DAY
Module Program
    Sub Main(ByVal args As String())
        Using con As New SqlClient.SqlConnection("data source=127.0.0.1,14330;User id=sa;password=St4nd-in!;Initial Catalog=example")
            con.Open()
            For Each file As String In {"schema.sql", "sample.sql"}
                Call New SqlClient.SqlCommand(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file)), con).ExecuteNonQuery()
            Next
        End Using
        Dim layer As New notify_datalayer.notify_datalayer("")
        Dim rows As DataRowCollection = layer.getMessage(args(0)).Rows
        If rows.Count = 0 Then Console.WriteLine("No message for day " & args(0))
        For Each row As DataRow In rows
            Console.WriteLine(row("LEM_TITLE") & ": " & row("LEM_MESSAGE") & If(row("LEM_ISWARN") = 1, " (warning)", ""))
        Next
        Console.WriteLine("Store: " & layer.getStoreURl())
    End Sub
End Module
