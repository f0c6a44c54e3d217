''' <summary>
''' Checks the sale cost report by product in its current and old forms, which take the same
''' arguments and must render the same rows. The expected rows are shared constants, so both forms
''' are held to identical cells under unit costing and under component costing. A line with no
''' quantity or retail is also checked in each form. Product rows carry a unit cost column, which
''' the grand total leaves empty.
''' </summary>
Public Class SaleCostByProductTests
    Inherits DatabaseTest

    Public Sub New()
        Db.Sales()
    End Sub

    Private Total As Double

    ''' <summary>
    ''' When old is set, SaleCostReportByProductOld runs with otherwise identical arguments, so only
    ''' the form differs.
    ''' </summary>
    Private Function Report(Optional ByVal transactionID As Integer = 0, Optional ByVal old As Boolean = False) As String
        Dim html As String = ""
        If old Then
            Db.Cost.SaleCostReportByProductOld(Nothing, html, Total, 0, Nothing, True, "#eee", "#ccc", 1, 0, False, True, False, 0,
                                        "{ d '2026-12-01' }", "{ d '2027-01-01' }", 2, transactionID, 1, True, 12, 2026, Db.Cnn)
            Return html
        End If
        Db.Cost.SaleCostReportByProduct(Nothing, html, Total, 0, Nothing, True, "#eee", "#ccc", 1, 0, False, True, False, 0,
                                        "{ d '2026-12-01' }", "{ d '2027-01-01' }", 2, transactionID, 1, True, 12, 2026, Db.Cnn)
        Return html
    End Function

    ''' <summary>
    ''' Cost is unit cost times quantity, 15.00 x 2.0 = 30.00; every product row checked here ends
    ''' with N.
    ''' </summary>
    Private Shared ReadOnly TomYum As String() = {"1)", "A1", "Tom yum", "100.00", "2.0", "28.57%", "200.00", "18.52%", "20.00", "180.00", "18.75%", "15.00", "30.00", "16.67%", "150.00", "83.33%", "N"}
    ''' <summary>
    ''' Under unit costing the set costs 100.00 each, so 200.00 for the two sold.
    ''' </summary>
    Private Shared ReadOnly SetByUnitCost As String() = {"1)", "F6", "Lunch set", "320.00", "2.0", "28.57%", "640.00", "59.26%", "100.00", "540.00", "56.25%", "100.00", "200.00", "37.04%", "340.00", "62.96%", "N"}
    Private Shared ReadOnly GrandByUnitCost As String() = {"Grand Total", "7.0", "100.00%", "1,080.00", "100.00%", "120.00", "960.00", "100.00%", "", "273.50", "28.49%", "686.50", "71.51%", ""}
    ''' <summary>
    ''' Under component costing the set costs 84.00 for the two sold, 42.00 each, which gives a
    ''' profit of 540 - 84 = 456.
    ''' </summary>
    Private Shared ReadOnly SetByParts As String() = {"1)", "F6", "Lunch set", "320.00", "2.0", "28.57%", "640.00", "59.26%", "100.00", "540.00", "56.25%", "42.00", "84.00", "15.56%", "456.00", "84.44%", "N"}
    ''' <summary>
    ''' Cost is 42 for tom yum + 45 for pad thai + 7.5 for lager + 84 for the set = 178.50, and
    ''' 178.50/960 = 18.59%.
    ''' </summary>
    Private Shared ReadOnly GrandByParts As String() = {"Grand Total", "7.0", "100.00%", "1,080.00", "100.00%", "120.00", "960.00", "100.00%", "", "178.50", "18.59%", "781.50", "81.41%", ""}

    <Fact>
    Public Sub UnitCostReportGivesEachProductWithSummariesAndTotals()
        Db.UnitCosts()
        Dim html As String = Report()
        Assert.Equal(TomYum, Database.Cells(html, "Tom yum"))
        Assert.Equal(SetByUnitCost, Database.Cells(html, "Lunch set"))
        Assert.Equal({"Summary for Noodle", "3.5", "50.00%", "790.00", "73.15%", "100.00", "690.00", "71.88%", "", "237.50", "34.42%", "452.50", "65.58%", ""}, Database.Cells(html, "Summary for Noodle"))
        Assert.Equal({"Summary for Food group", "5.5", "78.57%", "990.00", "91.67%", "120.00", "870.00", "90.63%", "", "267.50", "30.75%", "602.50", "69.25%", ""}, Database.Cells(html, "Summary for Food group"))
        Assert.Equal(GrandByUnitCost, Database.Cells(html, "Grand Total"))
        Assert.Equal(960.0, Total)
        ' Group headers read group :: department and must appear in this order.
        Assert.True(html.IndexOf("Food :: Soup") < html.IndexOf("Food :: Noodle") AndAlso html.IndexOf("Food :: Noodle") < html.IndexOf("Drinks :: Beer"))
    End Sub

    <Fact>
    Public Sub ComponentReportCostsTheSetByWhatWasSoldInIt()
        Db.Components()
        Dim html As String = Report()
        Assert.Equal(SetByParts, Database.Cells(html, "Lunch set"))
        Assert.Equal(GrandByParts, Database.Cells(html, "Grand Total"))
    End Sub

    <Fact>
    Public Sub OneBillIsReportedAlone()
        Db.UnitCosts()
        Dim html As String = Report(1)
        Assert.DoesNotContain("Lunch set", html)
        Assert.Equal({"Grand Total", "3.5", "100.00%", "290.00", "100.00%", "20.00", "270.00", "100.00%", "", "36.00", "13.33%", "234.00", "86.67%", ""}, Database.Cells(html, "Grand Total"))
        ' With only bill 1 reported, the tom yum quantity share is 2.0/3.5 = 57.14%.
        Assert.Equal("57.14%", Database.Cells(html, "Tom yum")(5))
    End Sub

    <Fact>
    Public Sub OldFormGivesTheSameReport()
        Db.UnitCosts()
        Dim html As String = Report(0, True)
        Assert.Equal(TomYum, Database.Cells(html, "Tom yum"))
        Assert.Equal(SetByUnitCost, Database.Cells(html, "Lunch set"))
        Assert.Equal(GrandByUnitCost, Database.Cells(html, "Grand Total"))
        Assert.Equal(960.0, Total)
        ' Clears every setting row left by the unit-cost run, so that nothing from it steers the
        ' component run on the same database.
        Db.Exec("DELETE FROM ProgramPropertyValue")
        Db.Components()
        html = Report(0, True)
        Assert.Equal(SetByParts, Database.Cells(html, "Lunch set"))
        Assert.Equal(GrandByParts, Database.Cells(html, "Grand Total"))
    End Sub

    <Fact>
    Public Sub ALineWithNoQuantityOrRetailCountsThemAsZeroInBothForms()
        Db.UnitCosts()
        Db.LineWithoutQuantityOrRetail()
        For Each old In {False, True}
            Dim html As String = Report(0, old)
            ' The discount is retail 0 less sale 20; the tea has no cost.
            Assert.Equal({"1)", "G7", "Green tea", "-", "-", "-", "0.00", "0.00%", "-20.00", "20.00", "2.04%", "0.00", "0.00", "0.00", "20.00", "100.00%", "N"}, Database.Cells(html, "Green tea"))
            Assert.Equal({"Grand Total", "7.0", "100.00%", "1,080.00", "100.00%", "100.00", "980.00", "100.00%", "", "273.50", "27.91%", "706.50", "72.09%", ""}, Database.Cells(html, "Grand Total"))
        Next
    End Sub
End Class
