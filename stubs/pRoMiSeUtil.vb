' Working replacement for the outside library pRoMiSeUtil: only the member that CostClass calls.
Namespace pRoMiSeUtil
    Public Class pRoMiSeUtil

        ''' <summary>The date as a quoted SQL date literal.</summary>
        Public Shared Function FormatDateForMySQL(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

    End Class
End Namespace
