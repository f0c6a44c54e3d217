''' <summary>
''' A fresh database on the test bed's MariaDB (db/start) for each test, with the shipped schema
''' loaded, and an open connection as the pages hand it to CostClass.
''' </summary>
Public Class Database
    Implements IDisposable

    Public ReadOnly Cnn As MySqlConnection
    Public ReadOnly Cost As New CostClass
    Private ReadOnly Name As String = "costing_test_" & Guid.NewGuid().ToString("N")

    Public Sub New()
        Dim server As String = If(Environment.GetEnvironmentVariable("COSTING_DB"), "Server=127.0.0.1;Port=3307;User ID=costing;Password=costing")
        Using admin As New MySqlConnection(server)
            admin.Open()
            Call New MySqlCommand("CREATE DATABASE " & Name, admin).ExecuteNonQuery()
        End Using
        Cnn = New MySqlConnection(server & ";Database=" & Name)
        Cnn.Open()
        Exec(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "Schema.sql")))
    End Sub

    Public Sub Exec(ByVal ParamArray sql() As String)
        For Each statement As String In sql
            Call New MySqlCommand(statement, Cnn).ExecuteNonQuery()
        Next
    End Sub

    Public Function Rows(ByVal sql As String) As DataTable
        Dim dt As New DataTable
        Call New MySqlDataAdapter(sql, Cnn).Fill(dt)
        Return dt
    End Function

    ''' <summary>One column of the rows, in their order.</summary>
    Public Shared Function Col(ByVal dt As DataTable, ByVal name As String) As String()
        Return dt.AsEnumerable().Select(Function(r) r(name).ToString()).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Exec("DROP DATABASE " & Name)
        Cnn.Dispose()
    End Sub
End Class
