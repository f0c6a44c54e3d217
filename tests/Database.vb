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

    ''' <summary>Shops 2 and 3; in shop 2 groups Food (Soup, Noodle) and Drinks (Beer), in shop 3 South food (South soup).</summary>
    Public Sub Catalogue()
        Exec("INSERT INTO ProductLevel (ProductLevelID, ProductLevelName, ProductLevelOrder, IsShop, IsInv) VALUES (2, 'North', 1, 1, 1), (3, 'South', 2, 1, 1)",
             "INSERT INTO ProductGroup (ProductGroupID, ProductGroupCode, ProductGroupName, ProductLevelID) VALUES (1, 'G1', 'Food', 2), (2, 'G2', 'Drinks', 2), (3, 'G3', 'South food', 3)",
             "INSERT INTO ProductDept (ProductDeptID, ProductGroupID, ProductDeptCode, ProductDeptName) VALUES (1, 1, 'D1', 'Soup'), (2, 1, 'D2', 'Noodle'), (3, 2, 'D3', 'Beer'), (4, 3, 'D4', 'South soup')",
             "INSERT INTO Products (ProductID, ProductCode, ProductName, ProductName1, ProductDeptID, Deleted) VALUES " &
             "(1, 'A1', 'Tom yum', 'Tom yum kung', 1, 0), (2, 'B2', 'Pad thai', 'Pad thai kung', 2, 0), (3, 'C3', 'Lager', 'Lager beer', 3, 0), (4, 'D4', 'Old lager', NULL, 3, 1), (5, 'E5', 'Curry', NULL, 4, 0)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Exec("DROP DATABASE " & Name)
        Cnn.Dispose()
    End Sub
End Class

''' <summary>The page's part of an Update* call: a request whose Form holds the posted fields.</summary>
Public Class PageRequest
    Public ReadOnly Property Form As New Collections.Specialized.NameValueCollection
End Class
