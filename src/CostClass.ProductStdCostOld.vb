Imports pRoMiSeUtil.pRoMiSeClass.UtilClass
Imports pRoMiSeUtil.pRoMiSeClass.AssemblyInfoClass
Imports System.Data

Imports POSMySQL.POSControl
Imports BackOfficeClass.BackOfficeDB
Imports BackOfficeClass.BackOfficeClass
Imports MySql.Data.MySqlClient

Partial Public Class CostClass

    ''' <summary>
    ''' Builds ReturnCostTable with a cost per ProductID for the shop and period. When the costing
    ''' setting is -1 it copies ProductCostTable. Otherwise it rolls costs up from recipe components
    ''' of sold orders, priced with the material standard costs built by MaterialStdCost.
    ''' ReturnCostTable is both the result name and the prefix of every temporary table, so calls
    ''' with distinct names keep their work tables apart.
    ''' </summary>
    Public Function ProductStdCost_old(ByRef ReturnCostTable As String, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySqlConnection) As Boolean



        'Get Calculation-Option
        Dim CostingType As Integer = -2
        ' The costing option comes from one ProgramPropertyValue row. If no row matches, or
        ' several do, CostingType stays -2 and the component-based branch runs.
        Dim ProgramPropertyValueTbl As DataTable = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=4 AND KeyID=1", objCnn)
        If ProgramPropertyValueTbl.Rows.Count = 1 Then
            CostingType = ProgramPropertyValueTbl.Rows(0)("PropertyValue")
        End If
        Dim ret As Boolean
        Dim tmpSql As String = ""

        ' The -1 branch matches cost rows to products by ProductCode, ignoring shop and period. A
        ' cost row whose code matches no product yields no result row.
        If CostingType = -1 Then
            'User ProductCostTable
            tmpSql = "select a.ProductID,ProductCost from Products a, ProductCostTable b where a.ProductCode=b.ProductCode"

            ' Dropping first means a result table left from an earlier run is replaced, not
            ' appended to.
            objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable, objCnn)
            objDB.sqlExecute("create table if not exists " & ReturnCostTable & " (ProductID int, TotalProductCost decimal(18,4), KEY KEYIndex(ProductID))", objCnn)
            objDB.sqlExecute("insert into " & ReturnCostTable & " " & tmpSql, objCnn)
        Else

            'Standard
            Dim blnSCOrRFCooking As Boolean = True

            If blnSCOrRFCooking = False Then
                ' Collects recipe materials from each product's active component group (EndDate
                ' NULL). ProductSet 1 products are expanded one level further, multiplying the
                ' outer and inner amounts; for example, 2 × 0.3 gives 0.6. UNION discards exact
                ' duplicate rows.
                tmpSql = "select a.ProductID,ProductSet, c.MaterialID, c.MaterialAmount, c.UnitSmallID, a.Deleted" & _
            " from Products a left outer join pcomponentgroup b on a.productid=b.productid" & _
            " left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid" & _
            " where b.EndDate is NULL" & _
            " and ProductSet IN (0,3,5,15)" & _
            " UNION" & _
            " select a.ProductID,a.ProductSet, e.MaterialID, c.MaterialAmount*e.MaterialAmount AS MaterialAmount, e.UnitSmallID, a.Deleted from Products a" & _
            " left outer join pcomponentgroup b on a.productid=b.productid" & _
            " left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid" & _
            " left outer join pcomponentgroup d ON c.materialid=d.productid" & _
            " left outer join productcomponent e ON d.pgroupid=e.pgroupid and d.ProductID=e.ProductID" & _
            " where b.EndDate is NULL" & _
            " and a.ProductSet IN (1)"

                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_DummyProduct", objCnn)
                objDB.sqlExecute("create table IF NOT EXISTS " & ReturnCostTable & "_DummyProduct (ProductID int, ProductSet tinyint, MaterialID int, MaterialAmount decimal(18,4), UnitSmallID int, Deleted bit)", objCnn)
                objDB.sqlExecute("insert into " & ReturnCostTable & "_DummyProduct " & tmpSql, objCnn)

                ' Materials used by children of set orders in the half-open range from StartDate
                ' up to EndDate. The dates are inserted unquoted, so they must arrive as valid SQL
                ' date expressions. The amount is the child's recipe quantity times the child
                ' line's quantity.
                tmpSql = "select b.ProductID,b.ProductSetType,e.MaterialID,(e.MaterialAmount*y.Amount) As MaterialAmount,e.UnitSmallID,0 " & _
               " from ordertransaction a, orderdetail b, orderspaproductsetlinkdetail x, orderdetail y, productcomponent e " & _
               " where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
               " AND b.OrderDetailID=x.OrderLinkID AND a.TransactionID=x.TransactionID AND a.ComputerID=x.ComputerID " & _
               " AND x.OrderDetailID=y.OrderDetailID AND x.TransactionID=y.TransactionID AND x.ComputerID=y.ComputerID " & _
               " AND x.ProductID=e.ProductID AND a.TransactionStatusID=2 " & _
               " AND a.ShopID=" & ShopID & " AND a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate

                'suppose Spa just only following Product-Setting
                ' MaterialAmount is Product * Spa (from Spa product-setting)

                objDB.sqlExecute("insert into " & ReturnCostTable & "_DummyProduct " & tmpSql, objCnn)


                ' The same calculation through OrderProductLinkDetail, so both kinds of linked
                ' children feed _DummyProduct.
                tmpSql = "select b.ProductID,b.ProductSetType,e.MaterialID,(e.MaterialAmount*y.Amount) As MaterialAmount,e.UnitSmallID,0 " & _
                " from ordertransaction a, orderdetail b, orderproductlinkdetail x, orderdetail y, productcomponent e " & _
                " where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
                " AND b.OrderDetailID=x.OrderLinkID AND a.TransactionID=x.TransactionID AND a.ComputerID=x.ComputerID " & _
                " AND x.OrderDetailID=y.OrderDetailID AND x.TransactionID=y.TransactionID AND x.ComputerID=y.ComputerID " & _
                " AND x.ProductID=e.ProductID AND a.TransactionStatusID=2 " & _
                " AND a.ShopID=" & ShopID & " AND a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate

                objDB.sqlExecute("insert into " & ReturnCostTable & "_DummyProduct " & tmpSql, objCnn)

                ' Sums MaterialAmount per product, set, material, unit and deleted flag. A
                ' material reached by several paths therefore ends up as a single row.
                tmpSql = "select ProductID,ProductSet,a.MaterialID,SUM(MaterialAmount) AS MaterialAmount,a.UnitSmallID,a.Deleted from " & ReturnCostTable & "_DummyProduct a " & _
                         "left outer join Materials m ON a.MaterialID=m.MaterialID" & _
                         " WHERE 0=0" & _
                         " group by ProductID,ProductSet,MaterialID,UnitSmallID,Deleted"

                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_Product ", objCnn)
                objDB.sqlExecute("create table if not exists " & ReturnCostTable & "_Product (ProductID int, ProductSet tinyint, MaterialID int, MaterialAmount decimal(18,4), UnitSmallID int, Deleted bit)", objCnn)
                objDB.sqlExecute("insert into " & ReturnCostTable & "_Product " & tmpSql, objCnn)
                objDB.sqlExecute("ALTER TABLE " & ReturnCostTable & "_Product ADD INDEX (ProductID)", objCnn)

                Dim MaterialTable As String = ReturnCostTable & "_StdCost"
                ' MaterialStdCost must fill MaterialTable before the cost query reads its
                ' MaterialID, TotalPrice and TotalAmount columns.
                Call MaterialStdCost(MaterialTable, SelMonth, SelYear, ShopID, objCnn)

                ' Cost is quantity × TotalPrice / TotalAmount, summed per product. For example,
                ' 0.5 × 200 / 100 gives 1. Materials with no standard-cost row contribute NULL,
                ' which SUM ignores.
                tmpSql = "select ProductID,SUM((a.MaterialAmount*b.TotalPrice)/b.TotalAmount) AS TotalProductCost from " & ReturnCostTable & "_Product a" & _
                " left outer join " & MaterialTable & " b ON a.MaterialID=b.MaterialID" & _
                " group by a.ProductID"
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable, objCnn)
                objDB.sqlExecute("create table if not exists " & ReturnCostTable & " (ProductID int, TotalProductCost decimal(18,4), KEY KEYIndex(ProductID))", objCnn)
                objDB.sqlExecute("insert into " & ReturnCostTable & " " & tmpSql, objCnn)

                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_DummyProduct", objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_Product ", objCnn)
                ' All three work tables of this path are dropped once the result is filled.
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_StdCost ", objCnn)


            Else

                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_ProductAmount", objCnn)
                ' Sold quantity per product and set type for the period. These totals later divide
                ' the total cost to give a unit cost.
                objDB.sqlExecute("create table IF NOT EXISTS " & ReturnCostTable & "_ProductAmount (ProductID int, ProductSetType int, SaleAmount decimal(18,4))", objCnn)


                ' Counts lines from transactions with TransactionStatusID 2 and line status 1 or
                ' 5, excluding product 0 and set types -6 and -1. ReceiptID is not checked here.
                tmpSql = "Insert INTO " & ReturnCostTable & "_ProductAmount(ProductID, ProductSetType, SaleAmount)" & _
                        " Select od.ProductID, od.ProductSetType, Sum(od.Amount)" & _
                        " From OrderTransaction ot INNER JOIN OrderDetail od" & _
                        " ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID" & _
                        " Where ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND ot.ShopID = " & ShopID & " AND " & _
                        " ot.TransactionStatusID = 2 AND od.OrderStatusID IN (1,5) AND od.ProductID <> 0 AND od.ProductSetType NOT IN (-6,-1)" & _
                        " Group By od.ProductID, od.ProductSetType "
                objDB.sqlExecute(tmpSql, objCnn)

                '   The Single Product -> Just OrderProductDetail

                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_DummyOrder", objCnn)
                ' _DummyOrder pairs each sold main product and sale mode with the product whose
                ' recipe is costed and the quantity used. The statements below expand and rewrite
                ' it in place, in order.
                objDB.sqlExecute("create table IF NOT EXISTS " & ReturnCostTable & "_DummyOrder (MainProductID int, ProductSet tinyint, CalculateProductID int, Amount decimal(18,4), SaleMode int, CalculateProductSetType tinyint)", objCnn)

                tmpSql = "Insert INTO " & ReturnCostTable & "_DummyOrder(MainProductID, ProductSet, CalculateProductID, Amount, SaleMode, CalculateProductSetType)" & _
                         " Select od.ProductID, od.ProductSetType, od.ProductID as CalculateProductID, Sum(od.Amount), od.SaleMode, od.ProductSetType" & _
                         " From OrderTransaction ot INNER JOIN OrderDetail od" & _
                         " ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                         " LEFT OUTER JOIN OrderProductLinkDetail opl" & _
                         " ON od.TransactionID = opl.TransactionID AND od.ComputerID = opl.ComputerID AND " & _
                         " od.OrderDetailID = opl.OrderDetailID" & _
                         " Where ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND ot.ShopID = " & ShopID & " AND " & _
                         " ot.TransactionStatusID = 2 AND od.OrderStatusID IN (1,5) AND od.ProductID <> 0 AND od.ProductSetType NOT IN (6,7,-6) AND " & _
                         " opl.OrderDetailID IS NULL" & _
                         " Group By od.ProductID, od.ProductSetType, od.SaleMode "
                ' Lines that are not children in OrderProductLinkDetail are costed as themselves.
                ' Set types 6, 7 and -6 are handled by the linked-child queries that follow.
                objDB.sqlExecute(tmpSql, objCnn)


                tmpSql = "Insert INTO " & ReturnCostTable & "_DummyOrder(MainProductID, ProductSet, CalculateProductID, Amount, SaleMode, CalculateProductSetType)" & _
                         " Select od.ProductID, od.ProductSetType, od2.ProductID as CalculateProductID, Sum(od2.Amount), od.SaleMode, od2.ProductSetType" & _
                         " From OrderTransaction ot, OrderDetail od, OrderSpaProductSetLinkDetail osp, OrderDetail od2" & _
                         " Where ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND ot.ShopID = " & ShopID & " AND " & _
                         " ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND ot.TransactionStatusID = 2 AND " & _
                         " od.OrderStatusID IN (1,5) AND od.ProductID <> 0 AND od.ProductSetType In (6,7) AND osp.TransactionID = od.TransactionID AND " & _
                         " osp.ComputerID = od.ComputerID AND osp.OrderLinkID = od.OrderDetailID AND osp.TransactionID = od2.TransactionID AND " & _
                         " osp.ComputerID = od2.ComputerID AND osp.OrderDetailID = od2.OrderDetailID AND od2.OrderStatusID IN (1,5) Group By" & _
                         " od.ProductID, od.ProductSetType, od2.ProductID, od.SaleMode, od2.ProductSetType "

                ' For set lines of type 6 or 7, each child linked through
                ' OrderSpaProductSetLinkDetail becomes a row with the parent as main product and
                ' the child as CalculateProductID. Only child lines with status 1 or 5 count.
                objDB.sqlExecute(tmpSql, objCnn)


                tmpSql = "Insert INTO " & ReturnCostTable & "_DummyOrder(MainProductID, ProductSet, CalculateProductID, Amount, SaleMode, CalculateProductSetType)" & _
                         " Select od.ProductID, od.ProductSetType, od2.ProductID as CalculateProductID, Sum(od2.Amount), od.SaleMode, od2.ProductSetType" & _
                         " From OrderTransaction ot, OrderDetail od, OrderProductLinkDetail osp, OrderDetail od2" & _
                         " Where ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND ot.ShopID = " & ShopID & " AND " & _
                         " ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND ot.TransactionStatusID = 2 AND " & _
                         " od.OrderStatusID IN (1,5) AND od.ProductID <> 0 AND od.ProductSetType In (6,7) AND osp.TransactionID = od.TransactionID AND " & _
                         " osp.ComputerID = od.ComputerID AND osp.OrderLinkID = od.OrderDetailID AND osp.TransactionID = od2.TransactionID AND " & _
                         " osp.ComputerID = od2.ComputerID AND osp.OrderDetailID = od2.OrderDetailID AND od2.OrderStatusID IN (1,5) Group By" & _
                         " od.ProductID, od.ProductSetType, od2.ProductID, od.SaleMode, od2.ProductSetType "

                ' The same pairing through OrderProductLinkDetail.
                objDB.sqlExecute(tmpSql, objCnn)

                tmpSql = "Update " & ReturnCostTable & "_DummyOrder od" & _
                         " LEFT OUTER JOIN PComponentGroup pg " & _
                         " ON od.CalculateProductID = pg.ProductID AND pg.SaleMode = 1 AND pg.EndDate Is NULL " & _
                         " LEFT OUTER JOIN ProductComponent pc" & _
                         " ON pc.ProductID = pg.ProductID AND pc.SaleMode = od.SaleMode AND pc.PGroupID = pg.PGroupID" & _
                         " Set od.SaleMode = 1" & _
                         " Where pc.PGroupID IS NULL AND od.SaleMode <> 1 "

                ' When the costed product's active SaleMode 1 group has no component for the row's
                ' sale mode, or no group exists, the row falls back to sale mode 1. This lets the
                ' material join find a recipe.
                objDB.sqlExecute(tmpSql, objCnn)


                tmpSql = "Insert INTO " & ReturnCostTable & "_DummyOrder(MainProductID, ProductSet, CalculateProductID, Amount, SaleMode, CalculateProductSetType)" & _
                         " Select od.MainProductID, od.ProductSet, pc.MaterialID as CalculateProductID, Sum(od.Amount * pc.MaterialAmount)," & _
                         " od.SaleMode, od.CalculateProductSetType From " & ReturnCostTable & "_DummyOrder od," & _
                         " PComponentGroup pg, ProductComponent pc" & _
                         " Where od.ProductSet IN (1,-2) AND od.MainProductID = pg.ProductID AND pg.SaleMode = 1 AND pg.EndDate Is NULL " & _
                         " AND pc.ProductID = pg.ProductID AND pc.SaleMode = od.SaleMode AND pc.PGroupID = pg.PGroupID Group By" & _
                         " od.MainProductID, od.ProductSet, pc.MaterialID, od.SaleMode, od.CalculateProductSetType "

                ' Rows of ProductSet 1 or -2 are expanded into their components, with Amount
                ' multiplied by each component's MaterialAmount; for example, 4 × 2 gives 8. This
                ' insert reads the original rows, so it must run before the delete below.
                objDB.sqlExecute(tmpSql, objCnn)

                tmpSql = "Delete From " & ReturnCostTable & "_DummyOrder" & _
                         " Where ProductSet IN (1,-2) AND MainProductID = CalculateProductID "
                ' Drops the original self-referencing rows of those sets, leaving only their
                ' component rows.
                objDB.sqlExecute(tmpSql, objCnn)


                tmpSql = "Update " & ReturnCostTable & "_DummyOrder od" & _
                        " LEFT OUTER JOIN PComponentGroup pg " & _
                        " ON od.CalculateProductID = pg.ProductID AND pg.SaleMode = 1 AND pg.EndDate Is NULL " & _
                        " LEFT OUTER JOIN ProductComponent pc" & _
                        " ON pc.ProductID = pg.ProductID AND pc.SaleMode = od.SaleMode AND pc.PGroupID = pg.PGroupID" & _
                        " Set od.SaleMode = 1" & _
                        " Where pc.PGroupID IS NULL AND od.SaleMode <> 1 "

                ' Repeats the fallback for the new component rows, which carry the parent's sale
                ' mode.
                objDB.sqlExecute(tmpSql, objCnn)


                ' Selects each costed product's active-group materials for the row's sale mode and
                ' sums Amount × MaterialAmount per main product and material. The column order
                ' must match _Product's columns, because the insert below lists none.
                tmpSql = "Select od.MainProductID, od.ProductSet, pc.MaterialID," & _
                         " Sum(od.Amount * pc.MaterialAmount), pc.UnitSmallID," & _
                          " 0 From " & ReturnCostTable & "_DummyOrder od," & _
                         " PComponentGroup pg, ProductComponent pc" & _
                         " Where od.CalculateProductID = pg.ProductID AND pg.EndDate IS NULL AND pg.PGroupID = pc.PGroupID AND " & _
                         " pg.ProductID = pc.ProductID AND od.SaleMode = pc.SaleMode Group By od.MainProductId, od.ProductSet," & _
                         " pc.MaterialID, pc.UnitSmallID "

                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_Product ", objCnn)
                objDB.sqlExecute("create table if not exists " & ReturnCostTable & "_Product (ProductID int, ProductSet tinyint, MaterialID int, MaterialAmount decimal(18,4), UnitSmallID int, Deleted tinyint)", objCnn)
                ' CalculateProductIDs with no active group or no matching components add nothing
                ' to _Product.
                objDB.sqlExecute("insert into " & ReturnCostTable & "_Product " & tmpSql, objCnn)
                objDB.sqlExecute("ALTER TABLE " & ReturnCostTable & "_Product ADD INDEX (ProductID)", objCnn)

                Dim MaterialTable As String = ReturnCostTable & "_StdCost"
                ' Standard costs are built here, before the final cost query needs them.
                Call MaterialStdCost(MaterialTable, SelMonth, SelYear, ShopID, objCnn)

                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable, objCnn)
                ' The result carries TotalSaleAmount and ProductSet, so the unit-cost division can
                ' update it in place.
                tmpSql = "Create TABLE If Not Exists " & ReturnCostTable & " (ProductID int, TotalProductCost decimal(18,4), TotalSaleAmount decimal(18,4), ProductSet int , KEY KEYIndex(ProductID)) "
                objDB.sqlExecute(tmpSql, objCnn)

                tmpSql = "Insert INTO " & ReturnCostTable & _
                        "(ProductID, TotalProductCost, TotalSaleAmount, ProductSet) Select a.ProductID," & _
                        " SUM((a.MaterialAmount*b.TotalPrice)/b.TotalAmount) AS TotalProductCost, c.SaleAmount, c.ProductSetType From " & _
                        ReturnCostTable & "_Product a LEFT OUTER JOIN " & MaterialTable & " b ON a.MaterialID = b.MaterialID " & _
                        " LEFT OUTER JOIN " & ReturnCostTable & "_ProductAmount c ON a.ProductID = c.ProductID " & _
                        " Group by a.ProductID, c.SaleAmount, c.ProductSetType "
                ' Joins sold totals by ProductID only. A product sold under several set types gets
                ' one row per type. A product missing from _ProductAmount gets NULL SaleAmount and
                ' ProductSet.
                objDB.sqlExecute(tmpSql, objCnn)


                tmpSql = "Update " & ReturnCostTable & _
                         " Set TotalProductCost = TotalProductCost / TotalSaleAmount Where ProductSet NOT IN (6,7) "
                ' Divides by the sold quantity except for set types 6 and 7, which keep the period
                ' total. For example, 10 / 10 gives 1.0. A zero quantity yields NULL under MySQL's
                ' default settings. Rows with a NULL ProductSet are not updated.
                objDB.sqlExecute(tmpSql, objCnn)

                ' Work tables are dropped only after the final update has used them.
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_DummyOrder", objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_Product ", objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_ProductAmount", objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_StdCost ", objCnn)

            End If

        End If
        Return ret
    End Function


    ''' <summary>
    ''' Chooses which product-name column a report should use for a language. The default
    ''' "ProductName" applies when no setting row exists or its value is not numeric.
    ''' </summary>
    Public Function ProductNameForReport(ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim tmpCmd As String
        Dim tmpPara As String
        Dim tmpTbl As DataTable

        tmpPara = "ProductName"

        tmpCmd = "select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=8 AND KeyID=1"
        tmpTbl = objDB.List(tmpCmd, objCnn)
        ' The IsNumeric check keeps the late-bound comparisons below from failing on a text value.
        ' Only the first row is read.
        If tmpTbl.Rows.Count > 0 AndAlso IsNumeric(tmpTbl.Rows(0)("PropertyValue")) Then


            ' With setting 99, LangID 1 selects ProductName1 and any other language selects
            ' ProductName. Setting 98 reverses this. Any other number keeps the default.
            If tmpTbl.Rows(0)("PropertyValue") = 99 Then
                If LangID = 1 Then
                    tmpPara = "ProductName1"
                Else
                    tmpPara = "ProductName"
                End If

            ElseIf tmpTbl.Rows(0)("PropertyValue") = 98 Then

                If LangID = 1 Then
                    tmpPara = "ProductName"
                Else
                    tmpPara = "ProductName1"
                End If
            End If
        End If

        ' The result is a column name, not a product name value.
        ProductNameForReport = tmpPara
    End Function

End Class
