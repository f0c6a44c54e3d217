''' <summary>
''' Tests saving and listing per-product costs in two forms: the plain cost table keyed by product
''' code, and the costs of one product cost group for one shop. The constructor loads the two-shop
''' catalogue. Costs turns each listed row into code=cost, or code=- where no cost is stored.
''' </summary>
Public Class ProductCostTests
    Inherits DatabaseTest

    Public Sub New()
        Db.Catalogue()
    End Sub

    Private Function Costs(ByVal dt As DataTable) As String()
        Return dt.AsEnumerable().Select(Function(r) r("ProductCode").ToString() & "=" & If(IsDBNull(r("ProductCost")), "-", CDec(r("ProductCost")).ToString("0.00"))).ToArray()
    End Function

    <Fact>
    Public Sub PostedCostsAreSavedByCodeAndListedForEditing()
        Dim page As New PageRequest
        ' The product code follows the caret, and "1,250" reads as 1250. "abc" and the Submit
        ' field save nothing, so only A1 and C3 get rows, and posting A1 again replaces its cost.
        page.Form("ProductCode^A1") = "12.5"
        page.Form("ProductCode^C3") = "1,250"
        page.Form("ProductCode^B2") = "abc"
        page.Form("Submit") = "Save"
        Db.Cost.UpdateProductCost(page, Db.Cnn)
        page.Form("ProductCode^A1") = "14"
        Db.Cost.UpdateProductCost(page, Db.Cnn)
        ' The list holds every undeleted product of both shops, so E5 from shop 3 appears and the
        ' deleted Old lager does not.
        Assert.Equal({"A1=14.00", "B2=-", "C3=1250.00", "E5=-"}, Costs(Db.Cost.SetProductCost(0, 0, 0, "", "", Db.Cnn)))
        Assert.Equal(2, Db.Rows("SELECT * FROM ProductCostTable").Rows.Count)
    End Sub

    <Fact>
    Public Sub SetProductCostFiltersByGroupDepartmentProductAndKeywords()
        Db.Exec("INSERT INTO ProductCostTable (ProductCode, ProductCost) VALUES ('A1', 10), ('C3', 3)")
        Assert.Equal({"A1=10.00", "B2=-"}, Costs(Db.Cost.SetProductCost(1, 0, 0, "", "", Db.Cnn)))
        Assert.Equal({"B2=-"}, Costs(Db.Cost.SetProductCost(0, 2, 0, "", "", Db.Cnn)))
        Assert.Equal({"C3=3.00"}, Costs(Db.Cost.SetProductCost(0, 0, 3, "", "", Db.Cnn)))
        ' Tom yum's names contain no "a" yet it still matches, so the keyword reaches beyond the
        ' product names. The sort puts Pad thai before Tom yum.
        Assert.Equal({"B2=-", "A1=10.00"}, Costs(Db.Cost.SetProductCost(1, 0, 0, "a", "a.ProductName", Db.Cnn)))
        ' "lag" matches Lager, and the deleted Old lager is left out.
        Assert.Equal({"C3=3.00"}, Costs(Db.Cost.SetProductCost(0, 0, 0, "lag", "", Db.Cnn)))
    End Sub

    <Fact>
    Public Sub SortTextThatIsNotAColumnListFallsBackToTheCode()
        ' Sort text that is not a plain column list is not used, and rows come back in code order.
        ' In the group list, LIMIT 2 is not applied either, so all three shop 2 products come
        ' back.
        Assert.Equal({"A1=-", "B2=-", "C3=-", "E5=-"}, Costs(Db.Cost.SetProductCost(0, 0, 0, "", "ProductName; DROP TABLE Products", Db.Cnn)))
        Assert.Equal({"A1=-", "B2=-", "C3=-"}, Costs(Db.Cost.SetProductCostByProductCostGroup(1, 2, 0, 0, 0, "", "ProductCode DESC LIMIT 2", Db.Cnn)))
        ' A real column with a direction is used as given.
        Assert.Equal({"E5=-", "C3=-", "B2=-", "A1=-"}, Costs(Db.Cost.SetProductCost(0, 0, 0, "", "a.ProductCode DESC", Db.Cnn)))
    End Sub

    <Fact>
    Public Sub PostedGroupCostsAreSavedAndListedForTheShop()
        Db.Cost.AddUpdateProductCostGroup("Menu", -1, "{ d '2026-12-01' }", "{ d '2027-01-01' }", 7, Db.Cnn)
        ' Group 2's cost of 99 for tom yum must not show in group 1, and group 1's cost of 1 for
        ' lager is replaced by the post.
        Db.Exec("UPDATE ProductCostGroup SET UpdateDate=NULL", "INSERT INTO ProductCostTable (ProductCostGroupID, ProductID, ProductCost) VALUES (2, 1, 99), (1, 3, 1)")
        Dim page As New PageRequest
        page.Form("ProductCostGroupIDUpdate") = "1"
        ' "1,020.5" reads as 1020.5, and "x" saves nothing.
        page.Form("ProductID:1") = "1,020.5"
        page.Form("ProductID:2") = "x"
        page.Form("ProductID:3") = "4"
        Db.Cost.UpdateUpdateProductCostByProductCostGroup(page, Db.Cnn)
        Assert.Equal({"A1=1020.50", "B2=-", "C3=4.00"}, Costs(Db.Cost.SetProductCostByProductCostGroup(1, 2, 0, 0, 0, "", "", Db.Cnn)))
        Assert.Equal({"B2=-"}, Costs(Db.Cost.SetProductCostByProductCostGroup(1, 2, 1, 2, 0, "pad", "", Db.Cnn)))
        Assert.Equal({"C3=4.00"}, Costs(Db.Cost.SetProductCostByProductCostGroup(1, 2, 2, 0, 3, "", "", Db.Cnn)))
        ' Shop 3 lists only its own product, E5.
        Assert.Equal({"E5=-"}, Costs(Db.Cost.SetProductCostByProductCostGroup(1, 3, 0, 0, 0, "", "", Db.Cnn)))
        Assert.Equal(1, Db.Rows("SELECT * FROM ProductCostGroup WHERE UpdateDate IS NOT NULL").Rows.Count)
        ' The save writes four ErrorLog entries that mention ProductCostTable, and this assertion
        ' pins that count.
        Assert.Equal(4, Db.Rows("SELECT * FROM ErrorLog WHERE ErrorMessage LIKE '%ProductCostTable%'").Rows.Count)
    End Sub
End Class
