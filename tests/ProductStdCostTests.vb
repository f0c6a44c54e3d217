''' <summary>
''' Runs the standard product cost builders on the December 2026 sales and compares their output.
''' Each test loads unit costs or component recipes, then either writes costs into a named result
''' table or gets a DataTable back, and reads the result as ProductID=cost strings or joined
''' columns. Component mode and the flexible set breakdown must also leave no working tables behind.
''' The last test checks which product name column reports use.
''' </summary>
Public Class ProductStdCostTests
    Inherits DatabaseTest
    ''' <summary>
    ''' ODBC date escapes that bound December 2026, with Finish on the day after it; the month and
    ''' year are also passed separately as 12 and 2026.
    ''' </summary>
    Private Const Start As String = "{ d '2026-12-01' }", Finish As String = "{ d '2027-01-01' }"

    Public Sub New()
        Db.Sales()
    End Sub

    Private Function Costs(ByVal table As String) As String()
        ' Formats each row as ProductID=TotalProductCost, ordered by ProductID, so an assertion
        ' fixes both which products appear and their order.
        Return Db.Rows("SELECT CONCAT(ProductID, '=', TotalProductCost) FROM " & table & " ORDER BY ProductID").AsEnumerable().Select(Function(r) r(0).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub UnitCostModeTakesTheShopsCostGroupForTheMonth()
        Db.UnitCosts()
        Db.Cost.ProductStdCost("StdUnit", 2, 12, 2026, Start, Finish, Db.Cnn)
        Assert.Equal({"1=15.0000", "2=25.0000", "3=4.0000", "6=100.0000"}, Costs("StdUnit"))
    End Sub

    <Fact>
    Public Sub ComponentModeCostsEachUnitAndTheSetsFromWhatWasSoldInThem()
        Db.Components()
        Db.Cost.ProductStdCost("StdParts", 2, 12, 2026, Start, Finish, Db.Cnn)
        ' Tom yum 100 g rice + 2 chili = 21; pad thai 150 g = 30; lager 10 chili = 5; the set holds 4 tom yum: 84 for the period.
        Assert.Equal({"1=21.0000", "2=30.0000", "3=5.0000", "6=84.0000"}, Costs("StdParts"))
        ' The backslash makes the underscore literal in LIKE, so this matches only tables whose
        ' names begin with stdparts_.
        Assert.Empty(Db.Rows("SHOW TABLES LIKE 'stdparts\_%'").Rows)
    End Sub

    <Fact>
    Public Sub OldFormCostsByCodeOrByComponents()
        Db.Components()
        Db.Cost.ProductStdCost_old("StdOld", 2, 12, 2026, Start, Finish, Db.Cnn)
        Assert.Equal({"1=21.0000", "2=30.0000", "3=5.0000", "6=84.0000"}, Costs("StdOld"))
        ' This setting row, together with a cost table keyed by product code, switches the old
        ' form to costing by code. Only the products whose codes are listed, 1 and 3, come back,
        ' which shows that rerunning into StdOld replaces its earlier rows.
        Db.Exec("INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2, 4, 1, -1)",
                "INSERT INTO ProductCostTable (ProductCode, ProductCost) VALUES ('A1', 12), ('C3', 3)")
        Db.Cost.ProductStdCost_old("StdOld", 2, 12, 2026, Start, Finish, Db.Cnn)
        Assert.Equal({"1=12.0000", "3=3.0000"}, Costs("StdOld"))
    End Sub

    <Fact>
    Public Sub FlexibleSetIsBrokenDownIntoMaterialsPerReceiptOrGrouped()
        Db.Components()
        Db.Exec("INSERT INTO OrderTransaction (TransactionID, ComputerID, CloseComputerID, ShopID, SaleDate, TransactionStatusID, ReceiptID, ReceiptMonth, ReceiptYear, DocType) VALUES (7, 1, 1, 2, '2026-12-20', 2, 7, 12, 2026, 8)",
                "INSERT INTO OrderDetail (TransactionID, ComputerID, OrderDetailID, ProductID, ProductSetType, Amount) VALUES (7, 1, 1, 6, 6, 1), (7, 1, 2, 2, -1, 1)",
                "INSERT INTO OrderProductLinkDetail (TransactionID, ComputerID, OrderDetailID, OrderLinkID, ProductID) VALUES (7, 1, 2, 1, 2)")
        Dim rows As DataTable = Db.Cost.FlexibleProductStdCost(6, 2, 12, 2026, Start, Finish, Db.Cnn)
        ' Tom yum (A1) materials are priced at TotalPrice/TotalAmount. Rice M01 is 1000/5000 = 0.2
        ' per g, so 100 g costs 20; chili M02 is 50/100 = 0.5, so 2 cost 1; together 21.
        Assert.Equal({"2 RC A1 4.0000 M01 100.0000 1000.0000 5000.0000", "2 RC A1 4.0000 M02 2.0000 50.0000 100.0000", "7 RC B2 1.0000 M01 150.0000 1000.0000 5000.0000"},
                     rows.AsEnumerable().Select(Function(r) String.Join(" ", r("ReceiptID"), r("DocumentTypeHeader"), r("SubProductCode"), r("SubAmount"), r("MaterialCode"), r("MaterialAmount"), r("TotalPrice"), r("TotalAmount"))))
        rows = Db.Cost.FlexibleProductStdCost(6, 2, 12, 2026, Start, Finish, False, Db.Cnn)
        Assert.Equal({"A1 4.0000 M01", "A1 4.0000 M02", "B2 1.0000 M01"}, rows.AsEnumerable().Select(Function(r) String.Join(" ", r("SubProductCode"), r("SubAmount"), r("MaterialCode"))))
        Assert.Empty(Db.Rows("SHOW TABLES LIKE 'dummyflexible%'").Rows)
    End Sub

    <Fact>
    Public Sub ProductNameForReportFollowsTheSettingAndLanguage()
        Assert.Equal("ProductName", Db.Cost.ProductNameForReport(1, Db.Cnn))
        ' With this row at 99, language 1 gets ProductName1; after the update to 98, language 2
        ' gets it instead.
        Db.Exec("INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2, 8, 1, 99)")
        Assert.Equal("ProductName1", Db.Cost.ProductNameForReport(1, Db.Cnn))
        Assert.Equal("ProductName", Db.Cost.ProductNameForReport(2, Db.Cnn))
        Db.Exec("UPDATE ProgramPropertyValue SET PropertyValue=98")
        Assert.Equal("ProductName", Db.Cost.ProductNameForReport(1, Db.Cnn))
        Assert.Equal("ProductName1", Db.Cost.ProductNameForReport(2, Db.Cnn))
    End Sub
End Class
