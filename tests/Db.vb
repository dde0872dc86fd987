<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The database of db/start.sh, emptied for each test, and the few calls the tests put rows in with.
Public MustInherit Class DbTest
    Implements IDisposable

    Protected ReadOnly cnn As New MySqlConnection(If(Environment.GetEnvironmentVariable("COSTING_DB"), "Server=127.0.0.1;Port=3316;Database=costing;Uid=costing;Pwd=costing"))
    Protected ReadOnly cost As New CostClass

    Sub New()
        cnn.Open()
        For Each row As DataRow In Query("SELECT table_name FROM information_schema.tables WHERE table_schema=DATABASE()").Rows
            Exec("TRUNCATE TABLE `" & row(0).ToString & "`")
        Next
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        cnn.Dispose()
    End Sub

    Protected Sub Exec(sql As String, ParamArray values() As Object)
        Using cmd As New MySqlCommand(sql, cnn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Inserts one row a value list, in the column order of db/schema.sql.
    Protected Sub Insert(table As String, ParamArray rows()() As Object)
        For Each values In rows
            Exec("INSERT INTO " & table & " VALUES (" & String.Join(",", Enumerable.Range(0, values.Length).Select(Function(i) "@p" & i)) & ")", values)
        Next
    End Sub

    Protected Function Query(sql As String) As DataTable
        Return New MySQL5DBClass.POSControl.CDBUtil().List(sql, cnn)
    End Function

    ' The values of one column, joined with commas.
    Protected Shared Function Col(dt As DataTable, name As String) As String
        Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) r(name).ToString))
    End Function

    ' What a page posts: an object whose Form holds the posted fields.
    Protected Shared Function Posted(ParamArray fields() As String) As Object
        Dim form As New Specialized.NameValueCollection
        For i = 0 To fields.Length - 1 Step 2
            form.Add(fields(i), fields(i + 1))
        Next
        Return New With {.Form = form}
    End Function
End Class
