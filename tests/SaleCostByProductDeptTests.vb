''' <summary>
''' Checks the product department sale cost report, which writes its HTML and the grand net total in
''' one call, with the same positional options in every test. Each row adds a running number, an
''' average price and a cost share of net. The tests cover unit and component costing, a single
''' bill, a linked item, and a line with no quantity or retail.
''' </summary>
Public Class SaleCostByProductDeptTests
    Inherits DatabaseTest
    Private Total As Double

    Public Sub New()
        Db.Sales()
    End Sub

    Private Function Report(Optional ByVal transactionID As Integer = 0) As String
        Dim html As String = ""
        ' A transactionID of 0 reports every bill; Total receives the grand net, which is 960 for
        ' the unit-cost fixture.
        Db.Cost.SaleCostReportByProductDept(Nothing, html, Total, 0, Nothing, True, "#eee", "#ccc", 1, 0, False, True, False, 0,
                                            "{ d '2026-12-01' }", "{ d '2027-01-01' }", 2, transactionID, 1, True, 12, 2026, Db.Cnn)
        Return html
    End Function

    <Fact>
    Public Sub UnitCostReportGivesEachDepartmentWithGroupSummariesAndTotals()
        Db.UnitCosts()
        Dim html As String = Report()
        ' Average price is retail over quantity, 200/2.0 = 100.00; cost share is cost over net,
        ' 30/180 = 16.67%.
        Assert.Equal({"1)", "D1", "Soup", "100.00", "2.0", "28.57%", "200.00", "18.52%", "20.00", "180.00", "18.75%", "30.00", "16.67%", "150.00", "83.33%", ""}, Database.Cells(html, "Soup"))
        ' Average price is 790/3.5 = 225.71, and cost share is 237.50/690 = 34.42%.
        Assert.Equal({"2)", "D2", "Noodle", "225.71", "3.5", "50.00%", "790.00", "73.15%", "100.00", "690.00", "71.88%", "237.50", "34.42%", "452.50", "65.58%", ""}, Database.Cells(html, "Noodle"))
        Assert.Equal({"Summary for Food", "5.5", "78.57%", "990.00", "91.67%", "120.00", "870.00", "90.63%", "267.50", "30.75%", "602.50", "69.25%", ""}, Database.Cells(html, "Summary for Food"))
        Assert.Equal({"Grand Total", "7.0", "100.00%", "1,080.00", "100.00%", "120.00", "960.00", "100.00%", "273.50", "28.49%", "686.50", "71.51%", ""}, Database.Cells(html, "Grand Total"))
        Assert.Equal(960.0, Total)
    End Sub

    <Fact>
    Public Sub UnitCostReportCountsTheRetailOfADiscountedLinkedItem()
        Db.UnitCosts()
        ' Adds a line to bill 1, linked through OrderLinkID 2. Its retail and member discount are
        ' counted in the Beer row, where indexes 6, 8 and 9 are retail, discount and net.
        Db.Exec("INSERT INTO OrderDetail (TransactionID, ComputerID, OrderDetailID, ProductID, ProductSetType, Amount) VALUES (1, 1, 3, 1, -1, 1)",
                "INSERT INTO OrderDiscountDetail (TransactionID, ComputerID, OrderDetailID, TotalRetailPrice, TotalPrice, SalePrice, MemberDiscount) VALUES (1, 1, 3, 30, 30, 25, 5)",
                "INSERT INTO OrderProductLinkDetail (TransactionID, ComputerID, OrderDetailID, OrderLinkID, ProductID) VALUES (1, 1, 3, 2, 1)")
        ' Lager 90 and the linked item's retail 30, less its member discount 5.
        Assert.Equal({"120.00", "5.00", "115.00"}, Database.Cells(Report(), "Beer").Where(Function(c, i) i = 6 Or i = 8 Or i = 9))
    End Sub

    <Fact>
    Public Sub ComponentReportCostsTheSetByWhatWasSoldInIt()
        Db.Components()
        Dim html As String = Report()
        ' Pad thai 30 x 1.5 and the set's 84 for the two sold.
        Assert.Equal({"129.00", "18.70%", "561.00", "81.30%", ""}, Database.Cells(html, "Noodle").Skip(11))
        Assert.Equal({"178.50", "18.59%", "781.50", "81.41%", ""}, Database.Cells(html, "Grand Total").Skip(8))
    End Sub

    <Fact>
    Public Sub OneBillIsReportedAlone()
        Db.UnitCosts()
        Dim html As String = Report(2)
        Assert.DoesNotContain("Soup", html)
        Assert.Equal({"Grand Total", "3.5", "100.00%", "790.00", "100.00%", "100.00", "690.00", "100.00%", "237.50", "34.42%", "452.50", "65.58%", ""}, Database.Cells(html, "Grand Total"))
    End Sub

    <Fact>
    Public Sub ALineWithNoQuantityOrRetailCountsThemAsZero()
        Db.UnitCosts()
        Db.LineWithoutQuantityOrRetail()
        Dim html As String = Report()
        ' The discount is retail 0 less sale 20; the tea has no cost.
        Assert.Equal({"2)", "D5", "Tea", "-", "-", "-", "0.00", "0.00%", "-20.00", "20.00", "2.04%", "0.00", "0.00", "20.00", "100.00%", ""}, Database.Cells(html, "Tea"))
        ' The tea's net of 20 raises the grand net to 960 + 20 = 980, and its discount of -20
        ' lowers the grand discount from 120 to 100.
        Assert.Equal({"Grand Total", "7.0", "100.00%", "1,080.00", "100.00%", "100.00", "980.00", "100.00%", "273.50", "27.91%", "706.50", "72.09%", ""}, Database.Cells(html, "Grand Total"))
    End Sub
End Class
