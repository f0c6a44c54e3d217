' Working replacement for the outside library BackOfficeClass: only the members that CostClass
' calls, reading the connected database.
Namespace BackOfficeClass.Configuration
    Public Class CPreferences

        ''' <summary>The Property row with this ID.</summary>
        Public Function PropertyInfo(ByVal propertyID As Integer, ByVal objCnn As MySqlConnection) As DataTable
            Return Query("SELECT * FROM Property WHERE PropertyID=@PropertyID", objCnn, "@PropertyID", propertyID)
        End Function

        ''' <summary>Whether the table exists in the connected database; names compared without case.</summary>
        Public Function CheckTableExist(ByVal tableName As String, ByVal objCnn As MySqlConnection) As Boolean
            Return Query("SELECT 1 FROM information_schema.TABLES WHERE TABLE_SCHEMA=DATABASE() AND LOWER(TABLE_NAME)=LOWER(@TableName)",
                         objCnn, "@TableName", tableName).Rows.Count > 0
        End Function

        ''' <summary>Whether the table has the column in the connected database; names compared without case.</summary>
        Public Function CheckColumnExist(ByVal tableName As String, ByVal columnName As String, ByVal objCnn As MySqlConnection) As Boolean
            Return Query("SELECT 1 FROM information_schema.COLUMNS WHERE TABLE_SCHEMA=DATABASE() AND LOWER(TABLE_NAME)=LOWER(@TableName) AND LOWER(COLUMN_NAME)=LOWER(@ColumnName)",
                         objCnn, "@TableName", tableName, "@ColumnName", columnName).Rows.Count > 0
        End Function

        Friend Shared Function Query(ByVal sql As String, ByVal objCnn As MySqlConnection, ByVal ParamArray nameValues() As Object) As DataTable
            Dim dt As New DataTable
            Using cmd As New MySqlCommand(sql, objCnn)
                For i As Integer = 0 To nameValues.Length - 1 Step 2
                    cmd.Parameters.AddWithValue(CStr(nameValues(i)), nameValues(i + 1))
                Next
                Using adapter As New MySqlDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

    End Class

    Public Class CCategory

        ''' <summary>-999 gives the shop levels above 1; any other value gives that one level.</summary>
        Public Function GetProductLevel(ByVal levelID As Integer, ByVal objCnn As MySqlConnection) As DataTable
            If levelID = -999 Then
                Return CPreferences.Query("SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelName", objCnn)
            End If
            Return CPreferences.Query("SELECT * FROM ProductLevel WHERE Deleted=0 AND ProductLevelID=@ProductLevelID", objCnn, "@ProductLevelID", levelID)
        End Function

    End Class

    ''' <summary>Only declared by CostClass; nothing of it is called.</summary>
    Public Class CProductDept
    End Class
End Namespace
