''' <summary>
''' Tests the three kinds of dated groups (material cost, product cost and transfer price) against a
''' fresh database. Each test adds groups with ID -1, then renames or re-dates one of them by its
''' ID. It then reads back the DateRangeString, EndMonth or ID columns that the list methods build.
''' Dates go in as ODBC date escapes, and each end date is the first day after the covered months.
''' The last test pins the costing mode that ChkCostingType reports.
''' </summary>
Public Class CostGroupTests
    Inherits DatabaseTest

    <Fact>
    Public Sub MaterialCostGroupsAreAddedRenamedAndListed()
        ' Winter runs from 2026-12-01 to 2027-03-01 and lists as 12/2026 - 2/2027, so the listed
        ' range ends the month before the end date.
        Db.Cost.AddUpdateCostGroup("Winter", -1, "{ d '2026-12-01' }", "{ d '2027-03-01' }", 7, Db.Cnn)
        Db.Cost.AddUpdateCostGroup("Spring", -1, "{ d '2027-03-01' }", "{ d '2027-06-01' }", 7, Db.Cnn)
        ' ID 2 is Spring, which staff 8 renames to Summer and re-dates, so the list holds two
        ' groups, not three. Its end of 2027-07-01 shows as EndMonth 6.
        Db.Cost.AddUpdateCostGroup("Summer", 2, "{ d '2027-04-01' }", "{ d '2027-07-01' }", 8, Db.Cnn)
        Assert.Equal({"Winter:12/2026 - 2/2027", "Summer:4/2027 - 6/2027"}, Database.Col(Db.Cost.MaterialCostGroup(0, Db.Cnn), "DateRangeString"))
        Dim one As DataTable = Db.Cost.MaterialCostGroup(2, Db.Cnn)
        Assert.Equal({"6"}, Database.Col(one, "EndMonth"))
        ' The update keeps both date stamps and records the updating staff ID 8, not the inserting
        ' 7.
        Assert.Equal({"8"}, Database.Col(Db.Rows("SELECT UpdateStaffID FROM MaterialCostGroup WHERE InsertDate IS NOT NULL AND UpdateDate IS NOT NULL AND MaterialCostGroupID=2"), "UpdateStaffID"))
    End Sub

    <Fact>
    Public Sub UnnamedMaterialCostGroupKeepsItsNameWhenReDated()
        Db.Cost.AddUpdateCostGroup("Winter", -1, "{ d '2026-12-01' }", "{ d '2027-03-01' }", 7, Db.Cnn)
        ' The overload without a name adds a group with an empty name, listed as ":3/2027 -
        ' 3/2027". Re-dating group 1 with the same overload keeps the name Winter.
        Db.Cost.AddUpdateCostGroup(-1, "{ d '2027-03-01' }", "{ d '2027-04-01' }", 7, Db.Cnn)
        Db.Cost.AddUpdateCostGroup(1, "{ d '2027-01-01' }", "{ d '2027-02-01' }", 9, Db.Cnn)
        Assert.Equal({"Winter:1/2027 - 1/2027"}, Database.Col(Db.Cost.MaterialCostGroup(1, Db.Cnn), "DateRangeString"))
        Assert.Equal({":3/2027 - 3/2027"}, Database.Col(Db.Cost.MaterialCostGroup(2, Db.Cnn), "DateRangeString"))
    End Sub

    <Fact>
    Public Sub AnEmptyDateChangesNothing()
        ' An empty or whitespace start or end date makes each add call write nothing, for all
        ' three group kinds.
        Db.Cost.AddUpdateCostGroup("Winter", -1, "{ d '2026-12-01' }", "", 7, Db.Cnn)
        Db.Cost.AddUpdateCostGroup(-1, " ", "{ d '2027-03-01' }", 7, Db.Cnn)
        Db.Cost.AddUpdateProductCostGroup("Winter", -1, "", "{ d '2027-03-01' }", 7, Db.Cnn)
        Db.Cost.AddUpdatePriceGroup("Winter", -1, "{ d '2026-12-01' }", " ", 7, Db.Cnn)
        Assert.Empty(Db.Cost.MaterialCostGroup(0, Db.Cnn).Rows)
        Assert.Empty(Db.Cost.ProductCostGroup(0, Db.Cnn).Rows)
        Assert.Empty(Db.Cost.MaterialPriceGroup(0, Db.Cnn).Rows)
    End Sub

    <Fact>
    Public Sub ProductCostGroupsAreAddedRenamedAndListed()
        Db.Cost.AddUpdateProductCostGroup("Menu A", -1, "{ d '2026-12-01' }", "{ d '2027-01-01' }", 7, Db.Cnn)
        Db.Cost.AddUpdateProductCostGroup("Menu B", -1, "{ d '2027-01-01' }", "{ d '2027-02-01' }", 7, Db.Cnn)
        ' The apostrophe in Menu A' is stored as given. Group 1 moves back to November, so its
        ' range becomes 11/2026 - 12/2026.
        Db.Cost.AddUpdateProductCostGroup("Menu A'", 1, "{ d '2026-11-01' }", "{ d '2027-01-01' }", 7, Db.Cnn)
        Assert.Equal({"Menu A':11/2026 - 12/2026", "Menu B:1/2027 - 1/2027"}, Database.Col(Db.Cost.ProductCostGroup(0, Db.Cnn), "DateRangeString"))
        Assert.Equal({"2"}, Database.Col(Db.Cost.ProductCostGroup(2, Db.Cnn), "ProductCostGroupID"))
    End Sub

    <Fact>
    Public Sub PriceGroupsAreAddedRenamedAndListed()
        Db.Cost.AddUpdatePriceGroup("Transfer", -1, "{ d '2026-12-01' }", "{ d '2027-01-01' }", 7, Db.Cnn)
        Db.Cost.AddUpdatePriceGroup("Next", -1, "{ d '2027-01-01' }", "{ d '2027-02-01' }", 7, Db.Cnn)
        ' The backslash in the name comes back unchanged, both in the list and in the single-group
        ' read.
        Db.Cost.AddUpdatePriceGroup("Back\slash", 2, "{ d '2027-01-01' }", "{ d '2027-03-01' }", 7, Db.Cnn)
        Assert.Equal({"Transfer:12/2026 - 12/2026", "Back\slash:1/2027 - 2/2027"}, Database.Col(Db.Cost.MaterialPriceGroup(0, Db.Cnn), "DateRangeString"))
        Assert.Equal({"Back\slash"}, Database.Col(Db.Cost.MaterialPriceGroup(2, Db.Cnn), "CostGroupName"))
    End Sub

    <Fact>
    Public Sub ChkCostingTypeReadsTheModeOrGivesFifo()
        ' With no ProgramPropertyValue rows the result is -2. With rows present it is -1, the
        ' value stored under PropertyID 4, while the PropertyID 3 row holds 1.
        Assert.Equal(-2, Db.Cost.ChkCostingType(Db.Cnn))
        Db.Exec("INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2, 4, 1, -1), (2, 3, 1, 1)")
        Assert.Equal(-1, Db.Cost.ChkCostingType(Db.Cnn))
    End Sub
End Class
