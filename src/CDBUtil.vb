Imports MySql.Data.MySqlClient

Namespace Global.MySQL5DBClass.POSControl
    ' The back office's database helper: runs SQL on the open connection that the caller owns.
    Public Class CDBUtil
        Function List(ByVal sql As String, ByVal objCnn As MySqlConnection) As DataTable
            Dim dt As New DataTable
            Using da As New MySqlDataAdapter(sql, objCnn)
                da.Fill(dt)
            End Using
            Return dt
        End Function

        Sub sqlExecute(ByVal sql As String, ByVal objCnn As MySqlConnection)
            Using cmd As New MySqlCommand(sql, objCnn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class
End Namespace
