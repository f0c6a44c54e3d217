''' <summary>
''' Tests MaterialStdCost, which fills a named table with each material's price per unit for one
''' month and shop, and also tests its older form. FIFO runs read the material cost group covering
''' the month, plus the group for the month before, which supplies the beginning price. Average runs
''' read the approved stock documents of the month instead. Each run rebuilds the table, and the
''' costing mode comes from ProgramPropertyValue. The constructor seeds shop 2 with
''' CalculateCostType 2.
''' </summary>
Public Class MaterialStdCostTests
    Inherits DatabaseTest

    Public Sub New()
        Db.Exec("INSERT INTO ProductLevel (ProductLevelID, ProductLevelName, IsShop, IsInv, CalculateCostType) VALUES (2, 'North', 1, 1, 2)",
                "INSERT INTO Materials (MaterialID, MaterialCode, MaterialName, UnitSmallID) VALUES (1, 'M01', 'Rice', 1), (2, 'M02', 'Chili', 2), (3, 'M03', 'Salt', 1)")
    End Sub

    Private Function Result(ByVal table As String, ByVal columns As String) As String()
        ' CONCAT_WS skips NULL columns, so a row whose receipt totals are NULL comes out shorter,
        ' as salt does below.
        Return Db.Rows("SELECT CONCAT_WS(' ', " & columns & ") FROM " & table & " ORDER BY MaterialID").AsEnumerable().Select(Function(r) r(0).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub FifoTakesTheCostGroupsCoveringTheMonthAndTheMonthBefore()
        Db.Exec("INSERT INTO MaterialCostGroup (MaterialCostGroupID, StartDate, EndDate) VALUES (1, '2026-11-01', '2026-12-01'), (2, '2026-12-01', '2027-01-01'), (3, '2026-10-01', '2027-02-01')",
                "INSERT INTO MaterialCostTable (MaterialCostGroupID, MaterialID, MaterialPrice, UnitSmallRatio) VALUES (1, 1, 900, 5000), (2, 1, 1000, 5000), (2, 2, 50, 100), (3, 1, 2000, 4000)")
        ' Rice gives 2000 / 4000 = 0.5. Chili and salt have no price in the chosen group, so each
        ' gets total 0, amount 1 and price 0.
        Db.Cost.MaterialStdCost("StdFifo", 12, 2026, 2, Db.Cnn)
        ' Group 3 starts first, so it covers both days; with no links every group counts.
        Assert.Equal({"1 2000.0000 4000.0000 2000.0000 4000.0000 0.5000", "2 0.0000 1.0000 0.0000 1.0000 0.0000", "3 0.0000 1.0000 0.0000 1.0000 0.0000"},
                     Result("StdFifo", "MaterialID, TotalPrice, TotalAmount, BeginningPricePerUnit, BeginningAmount, PricePerUnit"))
        ' Linking groups 1 and 2 to inventory 2, and group 3 to inventory 9, drops group 3 for
        ' shop 2. Rice then takes December's 1000 / 5000 = 0.2 with November's 900 as its
        ' beginning price, and chili gets 50 / 100 = 0.5 with no beginning price.
        Db.Exec("INSERT INTO MaterialCostGroupLinkInventory (MaterialCostGroupID, InventoryID) VALUES (1, 2), (2, 2), (3, 9)")
        Db.Cost.MaterialStdCost("StdFifo", 12, 2026, 2, Db.Cnn)
        Assert.Equal({"1 1000.0000 5000.0000 900.0000 5000.0000 0.2000", "2 50.0000 100.0000 0.0000 1.0000 0.5000", "3 0.0000 1.0000 0.0000 1.0000 0.0000"},
                     Result("StdFifo", "MaterialID, TotalPrice, TotalAmount, BeginningPricePerUnit, BeginningAmount, PricePerUnit"))
        ' Mode -1 is unit costing, and the run leaves the table empty, which also shows that each
        ' run clears earlier rows.
        Db.Exec("INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2, 4, 1, -1)")
        Db.Cost.MaterialStdCost("StdFifo", 12, 2026, 2, Db.Cnn)
        Assert.Empty(Result("StdFifo", "MaterialID"))
    End Sub

    <Fact>
    Public Sub JanuaryLooksBackToDecemberOfTheYearBefore()
        Db.Exec("INSERT INTO MaterialCostGroup (MaterialCostGroupID, StartDate, EndDate) VALUES (1, '2026-12-01', '2027-01-01'), (2, '2027-01-01', '2027-02-01')",
                "INSERT INTO MaterialCostTable (MaterialCostGroupID, MaterialID, MaterialPrice, UnitSmallRatio) VALUES (1, 1, 900, 5000), (2, 1, 1000, 5000)")
        ' Month 1 of 2027 takes its beginning price of 900 from the December 2026 group.
        Db.Cost.MaterialStdCost("StdJan", 1, 2027, 0, Db.Cnn)
        Assert.Equal("1 1000.0000 900.0000", Result("StdJan", "MaterialID, TotalPrice, BeginningPricePerUnit")(0))
    End Sub

    ''' <summary>Approved documents of December for shop 2: two beginnings (type 10, salt on both), receipts (2, 39), one waste line, and documents that must not count.</summary>
    Private Sub Documents()
        ' Type 10 moves no stock and holds the beginning prices. Types 2 and 39 add stock, and
        ' type 7 takes it away. Type 8 is kept out of standard profit and loss, and the second
        ' type 2 row is the same type in another language, which must not count a document twice.
        ' Documents 5 (status 1), 6 (November) and 7 (type 8) fall outside the run.
        Db.Exec("INSERT INTO DocumentType (DocumentTypeID, ShopID, LangID, MovementInStock, CalculateStandardProfitLoss) VALUES " &
                "(10, 2, 1, 0, 1), (2, 2, 1, 1, 1), (39, 2, 1, 1, 1), (7, 2, 1, -1, 1), (8, 2, 1, 1, 0), (2, 2, 2, 1, 1)",
                "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentDate, ProductLevelID) VALUES " &
                "(1, 2, 10, 2, '2026-12-01', 2), (2, 2, 2, 2, '2026-12-05', 2), (3, 2, 39, 2, '2026-12-09', 2), (4, 2, 7, 2, '2026-12-10', 2), " &
                "(5, 2, 2, 1, '2026-12-11', 2), (6, 2, 2, 2, '2026-11-30', 2), (7, 2, 8, 2, '2026-12-12', 2), (8, 2, 10, 2, '2026-12-15', 2)",
                "INSERT INTO DocDetail (DocumentID, ShopID, ProductID, ProductPricePerUnit, ProductNetPrice, UnitSmallAmount) VALUES " &
                "(1, 2, 1, 0.2, 0, 0), (1, 2, 2, 0.5, 0, 0), (1, 2, 3, 0.8, 0, 0), (2, 2, 1, 0, 1200, 5000), (2, 2, 2, 0, 30, 100), " &
                "(3, 2, 1, 0, 600, 2000), (4, 2, 1, 0, 300, 1000), (5, 2, 1, 0, 99, 1), (6, 2, 1, 0, 99, 1), (7, 2, 2, 0, 99, 1), (8, 2, 3, 0.6, 0, 0)")
    End Sub

    <Fact>
    Public Sub DocumentAverageGivesTheMonthsPricePerUnit()
        Documents()
        ' PropertyValue 2 selects the document average. Chili gives 30 / 100 = 0.3 with a
        ' beginning price of 0.5. Rice's receipt totals are 1200 + 600 and 5000 + 2000, with the
        ' waste left out.
        Db.Exec("INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2, 4, 1, 2)")
        Db.Cost.MaterialStdCost("StdAvg", 12, 2026, 2, Db.Cnn)
        ' Rice: (1200 + 600 - 300) / (5000 + 2000 - 1000); salt has no movement and keeps its beginning price, the average of 0.8 and 0.6.
        Dim expected = {"1 1500.0000 6000.0000 0.2000 0.2500 1800.0000 7000.0000", "2 30.0000 100.0000 0.5000 0.3000 30.0000 100.0000", "3 0.0000 0.0000 0.7000 0.7000"}
        Assert.Equal(expected, Result("StdAvg", "MaterialID, TotalPrice, TotalAmount, BeginningPricePerUnit, PricePerUnit, RecTotalPrice, RecTotalAmount"))
        ' No working table named after the target with an underscore is left behind. The backslash
        ' makes the underscore literal in LIKE.
        Assert.Empty(Db.Rows("SHOW TABLES LIKE 'stdavg\_%'").Rows)
        ' Mode 0 gives the same rows for this shop, whose CalculateCostType is 2.
        Db.Exec("UPDATE ProgramPropertyValue SET PropertyValue=0")
        Db.Cost.MaterialStdCost("StdAvg", 12, 2026, 2, Db.Cnn)
        Assert.Equal(expected, Result("StdAvg", "MaterialID, TotalPrice, TotalAmount, BeginningPricePerUnit, PricePerUnit, RecTotalPrice, RecTotalAmount"))
    End Sub

    <Fact>
    Public Sub OldFormAveragesTheDocumentsOfTheShopsCostType()
        Documents()
        ' With no mode row, the old form gives the same prices per unit as the document average:
        ' 0.25, 0.3 and 0.7.
        Db.Cost.MaterialStdCost_Old("StdOld", 12, 2026, 2, Db.Cnn)
        Assert.Equal({"1 0.2500", "2 0.3000", "3 0.7000"}, Result("StdOld", "MaterialID, PricePerUnit"))
    End Sub
End Class
