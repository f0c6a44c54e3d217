''' <summary>
''' Checks the department sale cost report, which runs in two steps. SaleCostReportByDept fills the
''' total, the payments and the credit-money table and returns department rows;
''' GenOutputSaleCostByDept then renders those rows into HTML, which the tests split into cells by
''' row label. Costs come either per unit or from component recipes priced by the month's documents.
''' </summary>
Public Class SaleCostByDeptTests
    Inherits DatabaseTest
    Private Total As Double
    ''' <summary>
    ''' Filled by the report step and passed to the output step; one test also asserts on it
    ''' directly.
    ''' </summary>
    Private Credit As DataTable

    Public Sub New()
        Db.Sales()
    End Sub

    Private Function Report(Optional ByVal transactionID As Integer = 0) As String
        Dim html As String = "", payments As DataTable = Nothing
        ' Must run before GenOutputSaleCostByDept, which consumes its rows, payments and Credit; a
        ' transactionID of 0 reports every bill.
        Dim rows As DataTable = Db.Cost.SaleCostReportByDept(html, Total, 0, Nothing, payments, Credit, "{ d '2026-12-01' }", "{ d '2027-01-01' }", 12, 2026, 2, transactionID, 1, Db.Cnn)
        Db.Cost.GenOutputSaleCostByDept(html, Total, 0, True, "#eee", "#ccc", rows, payments, Credit, 2, "{ d '2026-12-01' }", "{ d '2027-01-01' }", Db.Cnn)
        Return html
    End Function

    <Fact>
    Public Sub UnitCostReportGivesEachDepartmentWithGroupAndGrandTotals()
        Db.UnitCosts()
        Dim html As String = Report()
        ' Margin is profit over net, 150/180 = 83.33%; quantity share is 2.0/7.0 = 28.57%, and
        ' retail share is 200/1,040 = 19.23%.
        Assert.Equal({"D1", "Soup", "2.0", "28.57%", "200.00", "19.23%", "20.00", "180.00", "19.57%", "30.00", "150.00", "83.33%"}, Database.Cells(html, "Soup"))
        Assert.Equal({"D2", "Noodle", "3.5", "50.00%", "750.00", "72.12%", "100.00", "650.00", "70.65%", "237.50", "412.50", "63.46%"}, Database.Cells(html, "Noodle"))
        Assert.Equal({"Total for Food", "5.5", "78.57%", "950.00", "91.35%", "120.00", "830.00", "90.22%", "267.50", "562.50", "67.77%"}, Database.Cells(html, "Total for Food"))
        Assert.Equal({"Total for Drinks", "1.5", "21.43%", "90.00", "8.65%", "0.00", "90.00", "9.78%", "6.00", "84.00", "93.33%"}, Database.Cells(html, "Total for Drinks"))
        ' Profit is 562.50 + 84.00 = 646.50, and 646.50/920 = 70.27%.
        Assert.Equal({"Grand Total", "7.0", "100.00%", "1,040.00", "100.00%", "120.00", "920.00", "100.00%", "273.50", "646.50", "70.27%"}, Database.Cells(html, "Grand Total"))
    End Sub

    <Fact>
    Public Sub ComponentSourcePricesTheMaterialsByTheMonthsDocuments()
        Db.Components()
        Db.Exec("INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2, 3, 1, 1), (2, 4, 1, 2)",
                "INSERT INTO DocumentType (DocumentTypeID, ShopID, LangID, MovementInStock, CalculateStandardProfitLoss) VALUES (2, 2, 1, 1, 1)",
                "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentDate, ProductLevelID) VALUES (1, 2, 2, 2, '2026-12-02', 2)",
                "INSERT INTO DocDetail (DocumentID, ShopID, ProductID, ProductNetPrice, UnitSmallAmount) VALUES (1, 2, 1, 1000, 5000), (1, 2, 2, 50, 100)")
        ' The documents give the same prices per unit as the month's cost group, which FIFO (no mode row) takes.
        For Each fifo In {False, True}
            ' The second pass deletes the mode row so the month's cost group applies; the figures
            ' must stay the same.
            If fifo Then Db.Exec("DELETE FROM ProgramPropertyValue WHERE PropertyID=4")
            Dim html As String = Report()
            ' Tom yum 21 x 2; pad thai 30 x 1.5 (the set has no components of its own); lager 5 x 1.5.
            Assert.Equal({"42.00", "138.00", "76.67%"}, Database.Cells(html, "Soup").Skip(9))
            Assert.Equal({"45.00", "605.00", "93.08%"}, Database.Cells(html, "Noodle").Skip(9))
            ' Cost is 42 + 45 + 7.5 for lager = 94.50, so profit is 920 - 94.50 = 825.50. The skip
            ' is one less than for department rows, which have a code cell.
            Assert.Equal({"94.50", "825.50", "89.73%"}, Database.Cells(html, "Grand Total").Skip(8))
        Next
    End Sub

    <Fact>
    Public Sub OneBillIsReportedAloneWithTheCreditMoneyPayments()
        Db.UnitCosts()
        ' Each 999 payment is left out: one has status 1, one belongs to shop 3, and one falls on
        ' or after Finish.
        Db.Exec("INSERT INTO PayType (TypeID, PayType) VALUES (1, 'Cash'), (3, 'Card')",
                "INSERT INTO PayByCreditMoney (PayTypeID, ShopID, PayDate, PayAmount, PaymentVAT, CreditMoneyStatusID) VALUES " &
                "(1, 2, '2026-12-02', 100, 7, 2), (1, 2, '2026-12-20', 50, 3.5, 2), (3, 2, '2026-12-21', 70, 0, 2), (3, 2, '2026-12-22', 999, 0, 1), (1, 3, '2026-12-02', 999, 0, 2), (1, 2, '2027-01-02', 999, 0, 2)")
        Dim html As String = Report(1)
        Assert.DoesNotContain("Noodle", html)
        Assert.Equal({"Grand Total", "3.5", "100.00%", "290.00", "100.00%", "20.00", "270.00", "100.00%", "36.00", "234.00", "86.67%"}, Database.Cells(html, "Grand Total"))
        ' Cash is 100 + 50 with VAT 7 + 3.5. These payment rows carry no transaction, yet they
        ' appear in full even though only bill 1 is reported.
        Assert.Equal({"1 Cash 150.0000 10.5000", "3 Card 70.0000 0.0000"}, Credit.AsEnumerable().Select(Function(r) String.Join(" ", r("PayTypeID"), r("PayTypeName"), r("TotalPay"), r("TotalVAT"))))
    End Sub

    <Fact>
    Public Sub VatAddedOnTopCountsInTheNetShare()
        Db.UnitCosts()
        Db.Exec("INSERT INTO OrderTransaction (TransactionID, ComputerID, CloseComputerID, ShopID, SaleDate, TransactionStatusID, ReceiptID, ReceiptMonth, ReceiptYear, DocType, TransactionExcludeVAT) VALUES (7, 1, 1, 2, '2026-12-12 12:00', 2, 7, 12, 2026, 8, 21)",
                "INSERT INTO OrderDetail (TransactionID, ComputerID, OrderDetailID, ProductID, ProductSetType, Amount, VATType) VALUES (7, 1, 1, 1, 0, 3, 2)",
                "INSERT INTO OrderDiscountDetail (TransactionID, ComputerID, OrderDetailID, TotalRetailPrice, TotalPrice, SalePrice) VALUES (7, 1, 1, 300, 300, 300)")
        ' A sale of 300 plus 21 of VAT added on top gives a net of 321, the whole net of this
        ' single bill.
        Assert.Equal({"321.00", "100.00%"}, Database.Cells(Report(7), "Grand Total").Skip(6).Take(2))
    End Sub

    <Fact>
    Public Sub ALineWithNoQuantityOrRetailLeavesThoseCellsEmpty()
        Db.UnitCosts()
        Db.LineWithoutQuantityOrRetail()
        ' The quantity cells show - instead of a number, and the margin over a net of 0.00 shows
        ' 0.00%.
        Assert.Equal({"D5", "Tea", "-", "-", "0.00", "0.00%", "5.00", "0.00", "0.00%", "0.00", "0.00", "0.00%"}, Database.Cells(Report(), "Tea"))
    End Sub
End Class
