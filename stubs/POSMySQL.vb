' Working replacement for the outside library POSMySQL: only the members that CostClass calls,
' doing their work on the MySqlConnection they are given.
Namespace POSMySQL.POSControl
    Public Class CDBUtil

        ''' <summary>Runs one query and returns its rows, with column names as the SQL gives them.</summary>
        Public Function List(ByVal sql As String, ByVal objCnn As MySqlConnection) As DataTable
            Dim dt As New DataTable
            Using adapter As New MySqlDataAdapter(sql, objCnn)
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>Runs one statement that returns no rows.</summary>
        Public Sub sqlExecute(ByVal sql As String, ByVal objCnn As MySqlConnection)
            Using cmd As New MySqlCommand(sql, objCnn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

    End Class
End Namespace

Namespace POSMySQL.GlobalFunctions
    Public Class MyDateTime

        ''' <summary>The current date and time as a quoted SQL literal, ready to paste into SQL.</summary>
        Public Function CurrentDateTime() As String
            Return "'" & Now.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

    End Class
End Namespace
