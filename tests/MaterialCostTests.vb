''' <summary>
''' Tests how posted material prices are saved into a material cost group or a transfer price group,
''' and how the edit lists read them back. The constructor seeds two material groups and
''' departments, four materials (one deleted) and unit ratios of 5000 g to a sack and 100 pieces to
''' a box. Post builds the form a page would send. Prices renders each listed row as
''' code=price/large unit, or code=- when the row has no price.
''' </summary>
Public Class MaterialCostTests
    Inherits DatabaseTest

    Public Sub New()
        Db.Exec("INSERT INTO MaterialGroup (MaterialGroupID, MaterialGroupCode, MaterialGroupName) VALUES (1, 'MG1', 'Dry'), (2, 'MG2', 'Fresh')",
                "INSERT INTO MaterialDept (MaterialDeptID, MaterialGroupID, MaterialDeptCode, MaterialDeptName) VALUES (1, 1, 'R', 'Rice'), (2, 2, 'V', 'Veg')",
                "INSERT INTO Materials (MaterialID, MaterialCode, MaterialName, MaterialDeptID, UnitSmallID, Deleted) VALUES " &
                "(1, 'M01', 'Jasmine rice', 1, 1, 0), (2, 'M02', 'Chili', 2, 2, 0), (3, 'M03', 'Sticky rice', 1, 1, 0), (4, 'M04', 'Gone', 1, 1, 1)",
                "INSERT INTO UnitSmall (UnitSmallID, UnitSmallName) VALUES (1, 'g'), (2, 'piece')",
                "INSERT INTO UnitLarge (UnitLargeID, UnitLargeName) VALUES (1, 'Sack'), (2, 'Box')",
                "INSERT INTO UnitRatio (UnitLargeID, UnitSmallID, UnitSmallRatio) VALUES (1, 1, 5000), (2, 2, 100)")
    End Sub

    Private Function Prices(ByVal dt As DataTable) As String()
        Return dt.AsEnumerable().Select(Function(r) r("MaterialCode").ToString() & "=" & If(IsDBNull(r("MaterialPrice")), "-", CDec(r("MaterialPrice")).ToString("0.00") & "/" & r("UnitLargeName").ToString())).ToArray()
    End Function

    Private Function Post(ByVal groupID As String) As PageRequest
        Dim page As New PageRequest
        ' Field names carry the material ID after the colon, and MaterialUnit gives the large
        ' unit, whose UnitRatio row decides what is stored. "1,200" reads as 1200, while "n/a"
        ' saves nothing, so M03 stays without a price.
        page.Form("MaterialCostGroupIDUpdate") = groupID
        page.Form("MaterialID:1") = "1,200"
        page.Form("MaterialUnit:1") = "1"
        page.Form("MaterialID:2") = "35.5"
        page.Form("MaterialUnit:2") = "2"
        page.Form("MaterialID:3") = "n/a"
        page.Form("MaterialUnit:3") = "1"
        Return page
    End Function

    <Fact>
    Public Sub PostedMaterialCostsAreSavedWithTheirUnitsAndListed()
        Db.Cost.AddUpdateCostGroup("Winter", -1, "{ d '2026-12-01' }", "{ d '2027-01-01' }", 7, Db.Cnn)
        ' Clearing UpdateDate lets the later count show that saving prices stamps the group.
        Db.Exec("UPDATE MaterialCostGroup SET UpdateDate=NULL")
        Dim page As PageRequest = Post("1")
        Db.Cost.UpdateMaterialCost(page, Db.Cnn)
        page.Form("MaterialID:2") = "40"
        ' A second post to the same group replaces M02's 35.5 with 40 instead of adding a row.
        Db.Cost.UpdateMaterialCost(page, Db.Cnn)
        Assert.Equal({"M01=1200.00/Sack", "M02=40.00/Box", "M03=-"}, Prices(Db.Cost.SetMaterialCost(1, 0, 0, 0, "", "", Db.Cnn)))
        ' Each row keeps the small unit and ratio of the posted large unit: a sack gives 1 and
        ' 5000, a box gives 2 and 100.
        Assert.Equal({"1:1:5000.0000", "2:2:100.0000"}, Db.Rows("SELECT CONCAT(MaterialID, ':', UnitSmallID, ':', UnitSmallRatio) AS r FROM MaterialCostTable ORDER BY MaterialID").AsEnumerable().Select(Function(r) r(0).ToString()))
        Assert.Equal(1, Db.Rows("SELECT * FROM MaterialCostGroup WHERE UpdateDate IS NOT NULL").Rows.Count)
        ' A group with no prices still lists every undeleted material, each without a price. M04
        ' is deleted and never appears.
        Assert.Equal({"M01=-", "M02=-", "M03=-"}, Prices(Db.Cost.SetMaterialCost(2, 0, 0, 0, "", "", Db.Cnn)))
    End Sub

    <Fact>
    Public Sub SetMaterialCostFiltersByGroupDepartmentMaterialAndKeywords()
        Db.Cost.UpdateMaterialCost(Post("1"), Db.Cnn)
        ' The three numbers after the group ID filter by material group, department and material
        ' ID. Here material group 2 (Fresh) leaves only chili.
        Assert.Equal({"M02=35.50/Box"}, Prices(Db.Cost.SetMaterialCost(1, 2, 0, 0, "", "", Db.Cnn)))
        ' Department 1 holds both rices, and the sort text puts Sticky rice before Jasmine rice.
        Assert.Equal({"M03=-", "M01=1200.00/Sack"}, Prices(Db.Cost.SetMaterialCost(1, 0, 1, 0, "", "a.MaterialName DESC", Db.Cnn)))
        Assert.Equal({"M03=-"}, Prices(Db.Cost.SetMaterialCost(1, 0, 0, 3, "", "", Db.Cnn)))
        ' The keyword rice matches both rice names and drops chili.
        Assert.Equal({"M01=1200.00/Sack", "M03=-"}, Prices(Db.Cost.SetMaterialCost(1, 0, 0, 0, "rice", "", Db.Cnn)))
    End Sub

    <Fact>
    Public Sub PostedTransferPricesAreSavedWithTheirUnitsAndListed()
        Db.Cost.AddUpdatePriceGroup("Transfer", -1, "{ d '2026-12-01' }", "{ d '2027-01-01' }", 7, Db.Cnn)
        Db.Exec("UPDATE MaterialTransferPriceGroup SET UpdateDate=NULL")
        Dim page As PageRequest = Post("1")
        Db.Cost.UpdateMaterialPrice(page, Db.Cnn)
        page.Form("MaterialID:1") = "1300"
        ' Switching M01 to boxes stores UnitSmallID 2 and ratio 100 from the box's UnitRatio row,
        ' even though rice's own small unit is grams.
        page.Form("MaterialUnit:1") = "2"
        Db.Cost.UpdateMaterialPrice(page, Db.Cnn)
        Assert.Equal({"M01=1300.00/Box", "M02=35.50/Box", "M03=-"}, Prices(Db.Cost.SetMaterialPrice(1, 0, 0, 0, "", "", Db.Cnn)))
        ' With every filter set at once, keyword chi included, the list still finds chili.
        Assert.Equal({"M02=35.50/Box"}, Prices(Db.Cost.SetMaterialPrice(1, 2, 2, 2, "chi", "", Db.Cnn)))
        Assert.Equal({"2:100.0000"}, Db.Rows("SELECT CONCAT(UnitSmallID, ':', UnitSmallRatio) FROM MaterialTransferPriceTable WHERE MaterialID=1").AsEnumerable().Select(Function(r) r(0).ToString()))
        Assert.Equal(1, Db.Rows("SELECT * FROM MaterialTransferPriceGroup WHERE UpdateDate IS NOT NULL").Rows.Count)
        ' Transfer prices are written only to the transfer tables.
        Assert.Empty(Db.Rows("SELECT * FROM MaterialCostTable").Rows)
    End Sub
End Class
