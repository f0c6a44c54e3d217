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

    ''' <summary>
    ''' The catalogue and a month of closed bills in shop 2, December 2026: tom yum 2 (retail 200, sale 180),
    ''' a lunch set (type 6) 2 (retail 600, sale 500, with 4 tom yum in it at 40), pad thai 1.5 (150) and
    ''' lager 1.5 (90); and bills that must be left out: November, shop 3, not closed, no receipt.
    ''' </summary>
    Public Sub Sales()
        Catalogue()
        Exec("INSERT INTO Products (ProductID, ProductCode, ProductName, ProductDeptID) VALUES (6, 'F6', 'Lunch set', 2)",
             "INSERT INTO DocumentType (DocumentTypeID, ComputerID, LangID, DocumentTypeHeader) VALUES (8, 1, 1, 'RC')",
             "INSERT INTO OrderTransaction (TransactionID, ComputerID, CloseComputerID, ShopID, SaleDate, TransactionStatusID, ReceiptID, ReceiptMonth, ReceiptYear, DocType) VALUES " &
             "(1, 1, 1, 2, '2026-12-03 12:00', 2, 1, 12, 2026, 8), (2, 1, 1, 2, '2026-12-10 19:00', 2, 2, 12, 2026, 8), (3, 1, 1, 2, '2026-11-30 12:00', 2, 3, 11, 2026, 8), " &
             "(4, 1, 1, 3, '2026-12-04 12:00', 2, 1, 12, 2026, 8), (5, 1, 1, 2, '2026-12-05 12:00', 1, 0, 12, 2026, 8), (6, 1, 1, 2, '2026-12-06 12:00', 2, 0, 12, 2026, 8)",
             "INSERT INTO OrderDetail (TransactionID, ComputerID, OrderDetailID, ProductID, ProductSetType, Amount) VALUES " &
             "(1, 1, 1, 1, 0, 2), (1, 1, 2, 3, 0, 1.5), (2, 1, 1, 2, 0, 1.5), (2, 1, 2, 6, 6, 2), (2, 1, 3, 1, -1, 4), " &
             "(3, 1, 1, 1, 0, 5), (4, 1, 1, 5, 0, 1), (5, 1, 1, 1, 0, 3), (6, 1, 1, 1, 0, 3)",
             "INSERT INTO OrderDiscountDetail (TransactionID, ComputerID, OrderDetailID, TotalRetailPrice, TotalPrice, SalePrice, MemberDiscount) VALUES " &
             "(1, 1, 1, 200, 200, 180, 20), (1, 1, 2, 90, 90, 90, 0), (2, 1, 1, 150, 150, 150, 0), (2, 1, 2, 600, 600, 500, 100), (2, 1, 3, 40, 40, 40, 0), " &
             "(3, 1, 1, 500, 500, 500, 0), (4, 1, 1, 100, 100, 100, 0), (5, 1, 1, 300, 300, 300, 0), (6, 1, 1, 300, 300, 300, 0)",
             "INSERT INTO OrderProductLinkDetail (TransactionID, ComputerID, OrderDetailID, OrderLinkID, ProductID) VALUES (2, 1, 3, 2, 1)")
    End Sub

    ''' <summary>Component costing: rice 0.20 a gram and chili 0.50 a piece in December (FIFO); tom yum 21, pad thai 30, lager 5.</summary>
    Public Sub Components()
        Exec("INSERT INTO Materials (MaterialID, MaterialCode, MaterialName, UnitSmallID) VALUES (1, 'M01', 'Rice', 1), (2, 'M02', 'Chili', 2)",
             "INSERT INTO UnitSmall (UnitSmallID, UnitSmallName) VALUES (1, 'g'), (2, 'piece')",
             "INSERT INTO MaterialCostGroup (MaterialCostGroupID, StartDate, EndDate) VALUES (1, '2026-12-01', '2027-01-01')",
             "INSERT INTO MaterialCostTable (MaterialCostGroupID, MaterialID, MaterialPrice, UnitSmallRatio) VALUES (1, 1, 1000, 5000), (1, 2, 50, 100)",
             "INSERT INTO PComponentGroup (PGroupID, ProductID) VALUES (1, 1), (2, 2), (3, 3)",
             "INSERT INTO ProductComponent (PGroupID, ProductID, MaterialID, MaterialAmount, UnitSmallID) VALUES (1, 1, 1, 100, 1), (1, 1, 2, 2, 2), (2, 2, 1, 150, 1), (3, 3, 2, 10, 2)")
    End Sub

    ''' <summary>Unit-cost mode (-1): shop 2's December cost group has tom yum 15, pad thai 25, lager 4 and the set 100.</summary>
    Public Sub UnitCosts()
        Exec("INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2, 4, 1, -1)",
             "INSERT INTO ProductCostGroup (ProductCostGroupID, StartDate, EndDate) VALUES (1, '2026-12-01', '2027-01-01'), (2, '2026-11-01', '2026-12-01'), (3, '2026-12-01', '2027-01-01')",
             "INSERT INTO ProductCostGroupLinkShop (ProductCostGroupID, ProductLevelID) VALUES (1, 2), (2, 2), (3, 3)",
             "INSERT INTO ProductCostTable (ProductCostGroupID, ProductID, ProductCost) VALUES (1, 1, 15), (1, 2, 25), (1, 3, 4), (1, 6, 100), (2, 1, 99), (3, 1, 77)")
    End Sub

    ''' <summary>Green tea (7), with no cost, in a department of its own (Tea) in Drinks: one line on bill 1 with no quantity and no retail price, sold at 20 with 5 member discount.</summary>
    Public Sub LineWithoutQuantityOrRetail()
        Exec("INSERT INTO ProductDept (ProductDeptID, ProductGroupID, ProductDeptCode, ProductDeptName) VALUES (5, 2, 'D5', 'Tea')",
             "INSERT INTO Products (ProductID, ProductCode, ProductName, ProductDeptID) VALUES (7, 'G7', 'Green tea', 5)",
             "INSERT INTO OrderDetail (TransactionID, ComputerID, OrderDetailID, ProductID, ProductSetType, Amount) VALUES (1, 1, 4, 7, 0, NULL)",
             "INSERT INTO OrderDiscountDetail (TransactionID, ComputerID, OrderDetailID, TotalRetailPrice, TotalPrice, SalePrice, MemberDiscount) VALUES (1, 1, 4, NULL, 20, 20, 5)")
    End Sub

    ''' <summary>The text of each cell of the first report row that holds the label.</summary>
    Public Shared Function Cells(ByVal html As String, ByVal label As String) As String()
        Dim row As String = html.Split("<tr").First(Function(r) r.Contains(label))
        Return Text.RegularExpressions.Regex.Matches(row, "<td[^>]*>(.*?)</td>").Select(Function(m) Text.RegularExpressions.Regex.Replace(m.Groups(1).Value, "<[^>]+>", "")).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Exec("DROP DATABASE " & Name)
        Cnn.Dispose()
    End Sub
End Class

''' <summary>The page's part of an Update* call: a request whose Form holds the posted fields.</summary>
Public Class PageRequest
    Public ReadOnly Property Form As New Collections.Specialized.NameValueCollection
End Class

''' <summary>A test class with a fresh database for each of its tests.</summary>
Public MustInherit Class DatabaseTest
    Implements IDisposable
    Protected ReadOnly Db As New Database

    Public Sub Dispose() Implements IDisposable.Dispose
        Db.Dispose()
    End Sub
End Class
