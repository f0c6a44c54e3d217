Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Data

Partial Public Class CostClass

#Region "Standard Cost"

    '======================================================================================
    '   Function    :   ProductStdCost
    '   Parameters  :   
    '                   SelMonth - selected Month
    '                   SelYear - selected Year
    '   Description :   Calculate Product Standard Cost by month and year
    '======================================================================================
    Public Function ProductStdCost(ByRef ReturnCostTable As String, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, _
                                        ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySqlConnection) As Boolean
        Dim CostingType As Integer = -2
        ' CostingType starts at -2, so a missing setting row, or more than one row, sends the work
        ' to the component-based branch. Only a single matching row is ever read. The
        ' PropertyValue cell is converted implicitly to Integer, so a non-numeric value raises a
        ' cast error here instead of falling back to the default.
        Dim dt As DataTable = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=4 AND KeyID=1", objCnn)
        If dt.Rows.Count = 1 Then CostingType = dt.Rows(0).Item("PropertyValue")

        Dim IsError As Boolean
        Dim strSQL As String = ""

        ' With CostingType -1 no sales data are read. Each result row copies ProductCost straight
        ' into TotalProductCost, so the value is whatever the cost table holds for that product,
        ' not a cost derived from this period's orders.
        If CostingType = -1 Then
            Dim clsCfgPrefer As New BackOfficeClass.Configuration.CPreferences
            ' When ProductCostTable has no ProductID column, its rows are keyed by ProductCode and
            ' must be joined to Products to get the ID. A cost row whose code matches no product
            ' produces no result row.
            If clsCfgPrefer.CheckColumnExist("ProductCostTable", "ProductID", objCnn) = False Then
                strSQL = "select ProductID,ProductCost from Products a, ProductCostTable b where a.ProductCode=b.ProductCode"
                ' Every build drops and recreates the target, so rows left by an earlier or failed
                ' run never mix with the new ones. The KEY clause indexes ProductID in the result.
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable, objCnn)
                objDB.sqlExecute("create table if not exists " & ReturnCostTable & " (ProductID int, TotalProductCost decimal(18,4), KEY KEYIndex(ProductID))", objCnn)
                objDB.sqlExecute("insert into " & ReturnCostTable & " " & strSQL, objCnn)
            Else
                Dim iProductCostGroupID As Integer
                ' With a ProductID column the table holds several cost sets. GetProductCostGroupID
                ' picks the set for this shop, month and year, and only that group's rows are
                ' copied. The returned ID is concatenated as a bare number, so whatever value
                ' comes back, including 0, is used as the filter.
                iProductCostGroupID = GetProductCostGroupID(ShopID, SelMonth, SelYear, objCnn)

                strSQL = "Select ProductID, ProductCost From ProductCostTable Where ProductCostGroupID = " & iProductCostGroupID
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable, objCnn)
                objDB.sqlExecute("create table if not exists " & ReturnCostTable & " (ProductID int, TotalProductCost decimal(18,4), KEY KEYIndex(ProductID))", objCnn)
                objDB.sqlExecute("insert into " & ReturnCostTable & " " & strSQL, objCnn)
            End If

        Else

            '       CHECK IF SECOND PARAMETER IS SETTING TO FALSE OR TRUE
            '       FALSE -- ONLY COMPONENT COOKING
            '       TRUE -- SC/RF COOKING FOR PRODUCT WITH COMPONENT STRUCTURE.
            Dim blnSCOrRFCooking As Boolean = True

            If blnSCOrRFCooking = False Then
                ' Collects each product's recipe materials from its active component group
                ' (EndDate NULL). For ProductSet 1 products the second half goes one level deeper
                ' and multiplies the outer amount by the inner one; for example, 2 of a sub-item
                ' holding 0.3 of a material gives 0.6. UNION removes rows that are exact
                ' duplicates across the two halves.
                strSQL = "select a.ProductID,ProductSet, c.MaterialID, c.MaterialAmount, c.UnitSmallID, a.Deleted" &
                         " from Products a left outer join pcomponentgroup b on a.productid=b.productid" &
                         " left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid" &
                         " where b.EndDate is NULL and ProductSet IN (0,3,5,15)" &
                         " UNION" &
                         " select a.ProductID,a.ProductSet, e.MaterialID, c.MaterialAmount*e.MaterialAmount AS MaterialAmount, e.UnitSmallID, a.Deleted" &
                         " from Products a left outer join pcomponentgroup b on a.productid=b.productid" &
                         " left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid" &
                         " left outer join pcomponentgroup d ON c.materialid=d.productid" &
                         " left outer join productcomponent e ON d.pgroupid=e.pgroupid and d.ProductID=e.ProductID" &
                         " where b.EndDate is NULL and a.ProductSet IN (1)"

                ' _DummyProduct and every other temporary table carry the ReturnCostTable prefix,
                ' so runs that use different result names do not overwrite each other's work
                ' tables.
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_DummyProduct", objCnn)
                objDB.sqlExecute("create table IF NOT EXISTS " & ReturnCostTable & "_DummyProduct (ProductID int, ProductSet tinyint, MaterialID int, MaterialAmount decimal(18,4), UnitSmallID int, Deleted bit)", objCnn)
                objDB.sqlExecute("insert into " & ReturnCostTable & "_DummyProduct " & strSQL, objCnn)

                ' Adds the materials used by child lines linked to set orders in this shop, in the
                ' half-open range from StartDate up to but not including EndDate. StartDate and
                ' EndDate are pasted into the SQL unquoted, so they must already be valid SQL date
                ' expressions. MaterialAmount is scaled by the child line's quantity.
                strSQL = "select b.ProductID,b.ProductSetType,e.MaterialID,(e.MaterialAmount*y.Amount) As MaterialAmount,e.UnitSmallID,0 " &
                         " from ordertransaction a, orderdetail b, orderspaproductsetlinkdetail x, orderdetail y, productcomponent e " &
                         " where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " &
                         " AND b.OrderDetailID=x.OrderLinkID AND a.TransactionID=x.TransactionID AND a.ComputerID=x.ComputerID " &
                         " AND x.OrderDetailID=y.OrderDetailID AND x.TransactionID=y.TransactionID AND x.ComputerID=y.ComputerID " &
                         " AND x.ProductID=e.ProductID AND a.TransactionStatusID=2 " &
                         " AND a.ShopID=" & ShopID.ToString() & " AND a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate
                objDB.sqlExecute("insert into " & ReturnCostTable & "_DummyProduct " & strSQL, objCnn)

                ' Same calculation as the previous query, but through OrderProductLinkDetail, so
                ' children from both link tables end up in _DummyProduct.
                strSQL = "select b.ProductID,b.ProductSetType,e.MaterialID,(e.MaterialAmount*y.Amount) As MaterialAmount,e.UnitSmallID,0 " &
                         " from ordertransaction a, orderdetail b, orderproductlinkdetail x, orderdetail y, productcomponent e " &
                         " where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " &
                         " AND b.OrderDetailID=x.OrderLinkID AND a.TransactionID=x.TransactionID AND a.ComputerID=x.ComputerID " &
                         " AND x.OrderDetailID=y.OrderDetailID AND x.TransactionID=y.TransactionID AND x.ComputerID=y.ComputerID " &
                         " AND x.ProductID=e.ProductID AND a.TransactionStatusID=2 " &
                         " AND a.ShopID=" & ShopID.ToString() & " AND a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate
                objDB.sqlExecute("insert into " & ReturnCostTable & "_DummyProduct " & strSQL, objCnn)

                ' Merges the collected rows per product, set, material, unit and deleted flag by
                ' summing MaterialAmount. This way a material reached through several paths counts
                ' once with its combined quantity.
                strSQL = "select ProductID,ProductSet,a.MaterialID,SUM(MaterialAmount) AS MaterialAmount,a.UnitSmallID,a.Deleted from " & ReturnCostTable & "_DummyProduct a left outer join Materials m ON a.MaterialID=m.MaterialID WHERE 0=0" &
                         " group by ProductID,ProductSet,MaterialID,UnitSmallID,Deleted"

                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_Product ", objCnn)
                objDB.sqlExecute("create table if not exists " & ReturnCostTable & "_Product (ProductID int, ProductSet tinyint, MaterialID int, MaterialAmount decimal(18,4), UnitSmallID int, Deleted bit)", objCnn)
                objDB.sqlExecute("insert into " & ReturnCostTable & "_Product " & strSQL, objCnn)
                ' The index on ProductID is added only after the bulk insert has filled the table.
                objDB.sqlExecute("ALTER TABLE " & ReturnCostTable & "_Product ADD INDEX (ProductID)", objCnn)

                ' get all material stdcost
                Dim StdCostTB As String = ReturnCostTable & "_StdCost"
                ' MaterialStdCost must build StdCostTB before the cost query below reads it. That
                ' query expects the table to have MaterialID, TotalPrice and TotalAmount columns.
                MaterialStdCost(StdCostTB, SelMonth, SelYear, ShopID, objCnn)

                ' A material's unit cost is TotalPrice divided by TotalAmount. For example, 200 /
                ' 100 gives 2 per unit, so a product using 0.5 of it adds 1. Materials with no
                ' standard-cost row give NULL terms, which SUM skips. A zero TotalAmount yields
                ' NULL under MySQL's default settings.
                strSQL = "select ProductID,SUM((a.MaterialAmount*b.TotalPrice)/b.TotalAmount) AS TotalProductCost from " _
                            & ReturnCostTable & "_Product a left outer join " & StdCostTB & " b ON a.MaterialID=b.MaterialID group by a.ProductID"

                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable, objCnn)
                objDB.sqlExecute("create table if not exists " & ReturnCostTable & " (ProductID int, TotalProductCost decimal(18,4), KEY KEYIndex(ProductID))", objCnn)
                objDB.sqlExecute("insert into " & ReturnCostTable & " " & strSQL, objCnn)

                ' The work tables are removed only after the result has been filled from them. The
                ' result table itself is kept for the caller.
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_DummyProduct", objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_Product ", objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_StdCost ", objCnn)
            Else

                ' <1> CALCULATE THE AMOUNT OF PRODUCT SOLD DURING THIS PERIOD
                '       CREATE TABLE OF : ProductID, ProductSetType, Product Sold Amount
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_ProductAmount", objCnn)
                ' Step 1 sums the quantity sold per product and set type. It counts only lines
                ' from transactions with TransactionStatusID 2 and a nonzero ReceiptID, and only
                ' lines with OrderStatusID 1 or 5, in the period. Set types -6 and -1 are
                ' excluded. These totals later become the divisor that turns a total cost into a
                ' per-unit cost.
                objDB.sqlExecute("create table IF NOT EXISTS " & ReturnCostTable & "_ProductAmount (ProductID int, ProductSetType int, SaleAmount decimal(18,4))", objCnn)
                strSQL = "Insert INTO " & ReturnCostTable & _
                                "_ProductAmount(ProductID, ProductSetType, SaleAmount)" & _
                        " Select od.ProductID, od.ProductSetType, Sum(od.Amount)" & _
                        " From OrderTransaction ot INNER JOIN OrderDetail od ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID" & _
                        " Where ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND ot.ShopID = " & CStr(ShopID) & _
                        " AND ot.ReceiptID <> 0 AND  ot.TransactionStatusID = 2 AND od.OrderStatusID IN (1,5) AND od.ProductID <> 0" & _
                        " AND od.ProductSetType NOT IN (-6,-1)" & _
                        " Group By od.ProductID, od.ProductSetType "
                objDB.sqlExecute(strSQL, objCnn)

                ' <2> FIND THE DUMMY PRODUCTS
                '       BY CALCULATING AMOUNT RATIO OF DUMMY PRODUCT TO BASE MATERIAL
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_DummyOrder", objCnn)
                ' _DummyOrder holds, for each sold main product and sale mode, the product whose
                ' recipe is costed (CalculateProductID) and how much of it was used. Later
                ' statements expand and rewrite these rows in place, so their order matters.
                objDB.sqlExecute("create table IF NOT EXISTS " & ReturnCostTable & "_DummyOrder (MainProductID int, ProductSet tinyint, CalculateProductID int, " & _
                                    "Amount decimal(18,4), SaleMode int, CalculateProductSetType tinyint)", objCnn)

                ' A) CREATE THE TABLE FOR STORING THE ORDER (SINGLE PRODUCT AND SET PRODUCT)
                ' A.1) For Single Product
                strSQL = "Insert INTO " & ReturnCostTable & _
                          "_DummyOrder(MainProductID, ProductSet, CalculateProductID, Amount, SaleMode, CalculateProductSetType)" & _
                        " Select od.ProductID, od.ProductSetType, od.ProductID as CalculateProductID, Sum(od.Amount), od.SaleMode, od.ProductSetType" & _
                        " From OrderTransaction ot INNER JOIN OrderDetail od ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                        " LEFT OUTER JOIN OrderProductLinkDetail opl ON od.TransactionID = opl.TransactionID AND od.ComputerID = opl.ComputerID AND  od.OrderDetailID = opl.OrderDetailID" & _
                        " Where ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND ot.ShopID = " & CStr(ShopID) & " AND " & _
                        " ot.TransactionStatusID = 2 AND od.OrderStatusID IN (1,5) AND od.ProductID <> 0 AND od.ProductSetType NOT IN (6,7,-6)" & _
                        " AND  ot.ReceiptID <> 0 AND opl.OrderDetailID IS NULL" & _
                        " Group By od.ProductID, od.ProductSetType, od.SaleMode "
                ' A.1 takes lines that are not children in any product link (opl.OrderDetailID IS
                ' NULL) and costs each product as itself. Set types 6, 7 and -6 are left to the
                ' following queries, so a linked child line is counted under its parent and not
                ' again on its own.
                objDB.sqlExecute(strSQL, objCnn)

                ' A.2) For Set Product (SPA Screen Order)
                strSQL = "Insert INTO " & ReturnCostTable & _
                          "_DummyOrder(MainProductID, ProductSet, CalculateProductID, Amount, SaleMode, CalculateProductSetType)" & _
                        " Select od.ProductID, od.ProductSetType, od2.ProductID as CalculateProductID, Sum(od2.Amount), od.SaleMode, od2.ProductSetType" & _
                        " From OrderTransaction ot, OrderDetail od, OrderSpaProductSetLinkDetail osp, OrderDetail od2" & _
                        " Where ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND ot.ShopID = " & CStr(ShopID) & " AND " & _
                        " ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND ot.TransactionStatusID = 2 AND " & _
                        " od.OrderStatusID IN (1,5) AND od.ProductID <> 0 AND od.ProductSetType In (6,7) AND ot.ReceiptID <> 0 AND " & _
                        " osp.TransactionID = od.TransactionID AND  osp.ComputerID = od.ComputerID AND osp.OrderLinkID = od.OrderDetailID AND" & _
                        " osp.TransactionID = od2.TransactionID AND  osp.ComputerID = od2.ComputerID AND osp.OrderDetailID = od2.OrderDetailID AND" & _
                        " od2.OrderStatusID IN (1,5)" & _
                        " Group By od.ProductID, od.ProductSetType, od2.ProductID, od.SaleMode, od2.ProductSetType "
                ' For set lines of type 6 or 7, each linked child line becomes a row with the
                ' parent as MainProductID and the child as CalculateProductID. Child quantities
                ' are summed. Children whose OrderStatusID is not 1 or 5 are left out.
                objDB.sqlExecute(strSQL, objCnn)

                ' A.2) For Set Product (SPA Order)
                strSQL = "Insert INTO " & ReturnCostTable & _
                         "_DummyOrder(MainProductID, ProductSet, CalculateProductID, Amount, SaleMode, CalculateProductSetType)" & _
                       " Select od.ProductID, od.ProductSetType, od2.ProductID as CalculateProductID, Sum(od2.Amount), od.SaleMode, od2.ProductSetType" & _
                       " From OrderTransaction ot, OrderDetail od, OrderProductLinkDetail osp, OrderDetail od2" & _
                       " Where ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND ot.ShopID = " & CStr(ShopID) & " AND " & _
                       " ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND ot.TransactionStatusID = 2 AND " & _
                       " od.OrderStatusID IN (1,5) AND od.ProductID <> 0 AND od.ProductSetType In (6,7) AND ot.ReceiptID <> 0 AND " & _
                       " osp.TransactionID = od.TransactionID AND  osp.ComputerID = od.ComputerID AND osp.OrderLinkID = od.OrderDetailID AND" & _
                       " osp.TransactionID = od2.TransactionID AND  osp.ComputerID = od2.ComputerID AND osp.OrderDetailID = od2.OrderDetailID AND" & _
                       " od2.OrderStatusID IN (1,5)" & _
                       " Group By od.ProductID, od.ProductSetType, od2.ProductID, od.SaleMode, od2.ProductSetType "
                ' The same parent/child pairing through OrderProductLinkDetail. A set whose
                ' children appear in both link tables gets rows from each query.
                objDB.sqlExecute(strSQL, objCnn)


                ' UPDATE SALE MODE = 1 WHEN FIND HAS NO COMPONENT BAESD ON SALE MODE AND SWITCH TO OTHER SALE MODE
                strSQL = "Update " & ReturnCostTable & _
                            "_DummyOrder od LEFT OUTER JOIN PComponentGroup pg " & _
                            " ON od.CalculateProductID = pg.ProductID AND pg.SaleMode = 1 AND pg.EndDate Is NULL " & _
                            " LEFT OUTER JOIN ProductComponent pc ON pc.ProductID = pg.ProductID AND pc.SaleMode = od.SaleMode AND pc.PGroupID = pg.PGroupID" & _
                            " Set od.SaleMode = 1 Where pc.PGroupID IS NULL AND od.SaleMode <> 1 "
                ' Sale-mode fallback: a row is switched to sale mode 1 when the costed product's
                ' active group (SaleMode 1, EndDate NULL) has no component for the row's sale
                ' mode. The same happens when no such group exists at all. For example, a line in
                ' mode 2 whose recipe defines only mode 1 is then costed with the mode 1 recipe.
                objDB.sqlExecute(strSQL, objCnn)

                ' INSERT COMPONENT INTO DUMMY ORDER (NORMAL : PRODUCT SET OR SINGLE PRODUCT)
                strSQL = "Insert INTO " & ReturnCostTable & _
                        "_DummyOrder(MainProductID, ProductSet, CalculateProductID, Amount, SaleMode, CalculateProductSetType)" & _
                       " Select od.MainProductID, od.ProductSet, pc.MaterialID as CalculateProductID, Sum(od.Amount * pc.MaterialAmount), od.SaleMode, od.CalculateProductSetType" & _
                       " From " & ReturnCostTable & "_DummyOrder od, PComponentGroup pg, ProductComponent pc" & _
                       " Where od.ProductSet IN (1,-2) AND od.MainProductID = pg.ProductID AND pg.SaleMode = 1 AND pg.EndDate Is NULL " & _
                       " AND pc.ProductID = pg.ProductID AND pc.SaleMode = od.SaleMode AND pc.PGroupID = pg.PGroupID" & _
                       " Group By od.MainProductID, od.ProductSet, pc.MaterialID, od.SaleMode, od.CalculateProductSetType "
                ' For ProductSet 1 or -2, the product is replaced by its components. Each
                ' component becomes a new CalculateProductID, with Amount multiplied by its
                ' MaterialAmount; for example, 4 sold × 2 per product gives 8. The insert reads
                ' the rows the next statement deletes, so it must run first. It uses the sale mode
                ' set by the fallback above.
                objDB.sqlExecute(strSQL, objCnn)
                strSQL = "Delete From " & ReturnCostTable & _
                            "_DummyOrder Where ProductSet IN (1,-2) AND MainProductID = CalculateProductID "
                ' Removes the original self-referencing rows of those sets, so only their
                ' components are costed further. The inserted component rows survive because their
                ' CalculateProductID differs from MainProductID.
                objDB.sqlExecute(strSQL, objCnn)

                strSQL = "Update " & ReturnCostTable & _
                            "_DummyOrder od LEFT OUTER JOIN PComponentGroup pg " & _
                            " ON od.CalculateProductID = pg.ProductID AND pg.SaleMode = 1 AND pg.EndDate Is NULL " & _
                            " LEFT OUTER JOIN ProductComponent pc ON pc.ProductID = pg.ProductID AND pc.SaleMode = od.SaleMode AND pc.PGroupID = pg.PGroupID" & _
                            " Set od.SaleMode = 1 Where pc.PGroupID IS NULL AND od.SaleMode <> 1 "
                ' The fallback runs again because the inserted component rows inherit the parent's
                ' sale mode, which the component's own recipe may not define.
                objDB.sqlExecute(strSQL, objCnn)


                ' <2.2> FIXED DUMMY PRODUCT
                '       BY CALCULATING SET PRODUCTS WITH SETGROUPNO = -1
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_FlexibleDummyOrder", objCnn)
                ' Step 2.2 collects sold lines of set type 7 whose active group has SetGroupNo -1.
                ' It sums quantity per product and sale mode so that the set's own recipe can be
                ' costed directly.
                objDB.sqlExecute("create table IF NOT EXISTS " & ReturnCostTable & "_FlexibleDummyOrder (ProductID int, ProductSetType int, SaleAmount decimal(18,4), SaleMode tinyint)", objCnn)
                strSQL = "Insert INTO " & ReturnCostTable & _
                                "_FlexibleDummyOrder(ProductID, ProductSetType, SaleAmount, SaleMode)" & _
                        " Select od.ProductID, od.ProductSetType, Sum(od.Amount), od.SaleMode" & _
                        " From OrderTransaction ot INNER JOIN OrderDetail od ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID" & _
                        " INNER JOIN PComponentGroup pg ON od.ProductID = pg.ProductID AND pg.SaleMode = 1 AND pg.EndDate IS NULL AND pg.SetGroupNo = - 1" & _
                        " Where ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND ot.ShopID = " & CStr(ShopID) & " AND " & _
                        " ot.ReceiptID <> 0 AND ot.TransactionStatusID = 2 AND od.OrderStatusID IN (1,5) AND od.ProductID <> 0 AND od.ProductSetType = 7" & _
                        " Group By od.ProductID, od.ProductSetType, od.SaleMode "
                objDB.sqlExecute(strSQL, objCnn)
                strSQL = "Update " & ReturnCostTable & "_FlexibleDummyOrder od LEFT OUTER JOIN PComponentGroup pg " & _
                        " ON od.ProductID = pg.ProductID AND pg.SaleMode = 1 AND pg.EndDate Is NULL AND pg.SetGroupNo = -1 " & _
                        " LEFT OUTER JOIN ProductComponent pc ON pc.ProductID = pg.ProductID AND pc.SaleMode = od.SaleMode AND pc.PGroupID = pg.PGroupID" & _
                        " Set od.SaleMode = 1 Where pc.PGroupID IS NULL AND od.SaleMode <> 1 "
                ' The same sale-mode fallback, limited to groups with SetGroupNo -1, so the
                ' material join in step 4 finds components for these rows.
                objDB.sqlExecute(strSQL, objCnn)

                ' <4> FINDING PRODUCTS WITH MATERIALS OF COMPONENT
                '       CALCULATING PRODUCT SOLD AMOUNT * MATERIAL AMOUNT OF COMPONENT
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_Product ", objCnn)
                ' _Product accumulates the total material quantity per main product for the
                ' period. Deleted is always written as 0 in this branch.
                objDB.sqlExecute("create table if not exists " & ReturnCostTable & "_Product (ProductID int, ProductSet tinyint, MaterialID int, " & _
                                    "MaterialAmount decimal(18,4), UnitSmallID int, Deleted tinyint)", objCnn)

                strSQL = "Insert INTO " & ReturnCostTable & _
                                "_Product(ProductID, ProductSet, MaterialID, MaterialAmount, UnitSmallID, Deleted)" & _
                        " Select od.MainProductID, od.ProductSet, pc.MaterialID, Sum(od.Amount * pc.MaterialAmount), pc.UnitSmallID, 0" & _
                        " From " & ReturnCostTable & "_DummyOrder od, PComponentGroup pg, ProductComponent pc" & _
                        " Where od.CalculateProductID = pg.ProductID AND pg.EndDate IS NULL AND pg.PGroupID = pc.PGroupID AND " & _
                        " pg.ProductID = pc.ProductID AND od.SaleMode = pc.SaleMode Group By od.MainProductId, od.ProductSet, pc.MaterialID, pc.UnitSmallID "
                ' Step 4 replaces each _DummyOrder row with the materials of its
                ' CalculateProductID's active group for the row's sale mode. It sums Amount ×
                ' MaterialAmount per main product and material. A CalculateProductID with no
                ' active group or no components for that mode produces no rows, and therefore adds
                ' no cost.
                objDB.sqlExecute(strSQL, objCnn)
                strSQL = "Insert INTO " & ReturnCostTable & _
                                "_Product(ProductID, ProductSet, MaterialID, MaterialAmount, UnitSmallID, Deleted)" & _
                        " Select od.ProductID, od.ProductSetType, pc.MaterialID, Sum(od.SaleAmount * pc.MaterialAmount), pc.UnitSmallID, 0" & _
                        " From " & ReturnCostTable & "_FlexibleDummyOrder od, PComponentGroup pg, ProductComponent pc" & _
                        " Where od.ProductID = pg.ProductID AND pg.EndDate IS NULL AND pg.PGroupID = pc.PGroupID AND " & _
                        " pg.SetGroupNo = -1 AND pg.ProductID = pc.ProductID AND od.SaleMode = pc.SaleMode" & _
                        " Group By od.ProductID, od.ProductSetType, pc.MaterialID, pc.UnitSmallID "
                ' Adds the materials of the type 7 lines from step 2.2 to the same table, keyed by
                ' the set product itself.
                objDB.sqlExecute(strSQL, objCnn)

                objDB.sqlExecute("ALTER TABLE " & ReturnCostTable & "_Product ADD INDEX (ProductID)", objCnn)

                ' get all material stdcost
                Dim StdCostTB As String = ReturnCostTable & "_StdCost"
                ' Standard costs must exist before step 5. StdCostTB is expected to expose
                ' MaterialID, TotalPrice and TotalAmount as used there.
                MaterialStdCost(StdCostTB, SelMonth, SelYear, ShopID, objCnn)

                ' <5> CALCULATE PRODUCT TOTAL COST
                '       GROUP BY PRODUCTID OF COMPONENT
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable, objCnn)

                ' This result also carries TotalSaleAmount and ProductSet, so the per-unit
                ' division can be done in place afterwards.
                strSQL = "Create TABLE If Not Exists " & ReturnCostTable & _
                                " (ProductID int, TotalProductCost decimal(18,4), TotalSaleAmount decimal(18,4), ProductSet int ," & _
                                " KEY KEYIndex(ProductID)) "
                objDB.sqlExecute(strSQL, objCnn)
                strSQL = "Insert INTO " & ReturnCostTable & _
                           "(ProductID, TotalProductCost, TotalSaleAmount, ProductSet)" & _
                        " Select a.ProductID, SUM((a.MaterialAmount*b.TotalPrice)/b.TotalAmount) AS TotalProductCost, c.SaleAmount, c.ProductSetType" & _
                        " From " & ReturnCostTable & "_Product a LEFT OUTER JOIN " & StdCostTB & " b ON a.MaterialID = b.MaterialID " & _
                        " LEFT OUTER JOIN " & ReturnCostTable & "_ProductAmount c ON a.ProductID = c.ProductID " & _
                        " Group by a.ProductID, c.SaleAmount, c.ProductSetType "
                ' Sums material quantity × (TotalPrice / TotalAmount) per product and attaches the
                ' sold totals from step 1. The join to _ProductAmount is on ProductID only. A
                ' product sold under two set types therefore yields one row per type, each with
                ' the full material cost. A product missing from step 1 gets NULL SaleAmount and
                ' ProductSet.
                objDB.sqlExecute(strSQL, objCnn)

                strSQL = "Update " & ReturnCostTable & _
                        " Set TotalProductCost = TotalProductCost / TotalSaleAmount Where ProductSet NOT IN (6,7) "
                ' Turns totals into a unit cost, except for set types 6 and 7, which keep the
                ' period total. For example, 10 sold × 0.5 × 2 gives a total of 10, and 10 / 10
                ' sold gives 1.0. A zero TotalSaleAmount gives NULL under MySQL's default
                ' settings. Rows with a NULL ProductSet keep their total, because NULL NOT IN
                ' (6,7) is not true.
                objDB.sqlExecute(strSQL, objCnn)

                'Clear all temp TABLE
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_FlexibleDummyOrder", objCnn)
                ' All work tables from this branch are dropped once the result holds the final
                ' figures. Only the ReturnCostTable itself remains.
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_DummyOrder", objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_Product ", objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_ProductAmount", objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_StdCost ", objCnn)

            End If
        End If

        Return IsError
    End Function


#End Region

End Class
