''' <summary>
''' Runs the data layer's queries on one connection that getConnection sets up for the named
''' database when the object is made. GetDataTable returns the rows as a table, and any failure is
''' logged and gives an empty table instead of an exception.
''' </summary>
Class classConnection
    Dim con As Object
    Sub New(ByVal dbName As String)
        Call getConnection(dbName, con)
    End Sub
    Public Function GetDataTable(ByVal query As String, ByVal parameters As Object) As DataTable
        Dim dt As New DataTable
        Try
            Dim cmd As Object = con.CreateCommand()
            cmd.CommandText = query
            If parameters IsNot Nothing Then
                For Each param As Object In parameters
                    cmd.Parameters.Add(param)
                Next
            End If
            dt.Load(cmd.ExecuteReader())
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "classConnection", "GetDataTable", True)
        End Try
        Return dt
    End Function
End Class
