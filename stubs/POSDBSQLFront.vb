' Working replacement for the outside library POSDBSQLFront: only the member that CostClass calls.
Namespace POSDBSQLFront
    Public Module POSUtilSQL

        ''' <summary>Records a text with the current time in the ErrorLog table.</summary>
        Public Sub InsertErrorDetail(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal errorMessage As String)
            Using cmd As New MySqlCommand("INSERT INTO ErrorLog (ErrorTime, ErrorMessage) VALUES (NOW(), @ErrorMessage)", objCnn)
                cmd.Parameters.AddWithValue("@ErrorMessage", errorMessage)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

    End Module
End Namespace
