Imports MySql.Data.MySqlClient
Imports POSMySQL.GlobalFunctions
Imports BackOfficeClass.Configuration
Imports POSMySQL.POSControl

Partial Public Class CostClass

#Region "Sale Report"
    ''' <summary>
    ''' Builds a sales and cost report per department, grouped by product group. It fills
    ''' timestamp-named scratch tables, runs one aggregate query over completed, receipted orders,
    ''' and passes the rows to SaleCostReportByProductDeptOutput to render them. It then drops the
    ''' scratch tables and returns the same HTML it leaves in outputString, with net sales in
    ''' grandTotal.
    ''' </summary>
    Function SaleCostReportByProductDept(ByRef PayTypeList As DataTable, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal ViewOption As Integer, _
                               ByVal ReportByBill As Boolean, _
                               ByVal ReportByProduct As Boolean, _
                               ByVal ReportByTime As Boolean, _
                               ByVal GroupByParam As Integer, _
                               ByVal StartDate As String, _
                               ByVal EndDate As String, _
                               ByVal ShopID As Integer, _
                               ByVal TransactionID As Integer, _
                               ByVal ComputerID As Integer, _
                               ByVal DisplaySummary As Boolean, _
                               ByVal SelMonth As Integer, _
                               ByVal SelYear As Integer, _
                               ByVal objCnn As MySqlConnection _
                               ) As String

        Dim strSQL As String = ""
        Dim WherePayDate As String = ""

        Dim SaleDateQueryStr As String = ""

        Dim LodedDataList As DataTable

        Dim dbQueryString As String = ""

        Dim objPref As New CPreferences

        Dim dtPref As DataTable
        dbQueryString = ""
        ' Only the first row of PropertyInfo(1) is read, here and at the EnableNotInRevenue
        ' lookup, so an empty result throws before any table is created.
        dtPref = objPref.PropertyInfo(1, objCnn)
        Dim ImportDataToCopyQuery As String
        Dim TempZeroString As String = ""
        Dim count As Integer
        ' The shop ID is left-padded with zeros to four characters. For example, ShopID 7 runs the
        ' loop three times and gives "0007", while ShopID 12345 skips the loop and stays "12345".
        If dtPref.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            For count = 1 To 4 - (Len(ShopID.ToString))
                TempZeroString = TempZeroString & "0"
            Next
            ImportDataToCopyQuery = TempZeroString & ShopID.ToString
        Else
            ImportDataToCopyQuery = ""
        End If

        ' The costing type picks which cost formula the main query uses further down.
        Dim CostingType As Integer = ChkCostingType(objCnn)
        Dim EnableNotInRevenue As Boolean = False

        ' A missing column or a value that cannot convert as Boolean falls back to False instead
        ' of failing the report.
        Try
            EnableNotInRevenue = dtPref.Rows(0).Item("EnableNotInRevenue")
        Catch Ex As Exception
            EnableNotInRevenue = False
        End Try

        Dim ShopListCode As String = ""
        ' For ShopID 0 this joins every ProductLevelID from GetProductLevel(-999) behind a leading
        ' "0", so IDs 1 and 2 give "0,1,2". An empty level list leaves the string empty.
        If ShopID = 0 Then
            Dim objCat As New CCategory
            Dim levelData As DataTable = objCat.GetProductLevel(-999, objCnn)
            For i = 0 To levelData.Rows.Count - 1
                ShopListCode = ShopListCode & "," & levelData.Rows(i)("ProductLevelID").ToString
            Next
            If ShopListCode <> "" Then
                ShopListCode = "0" & ShopListCode
            End If
        Else
            ShopListCode = ShopID.ToString
        End If

        ' The single-transaction filter applies only when both IDs are positive, because a
        ' transaction is identified by the pair.
        If TransactionID > 0 And ComputerID > 0 Then
            strSQL = strSQL & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If
        If ShopID > 0 Then
            strSQL = strSQL & " AND a.ShopID IN (" & ShopListCode & ")"
            WherePayDate = WherePayDate & " AND ShopID IN (" & ShopListCode & ")"
            SaleDateQueryStr = SaleDateQueryStr & " AND a.ShopID IN (" & ShopListCode & ")"
        End If


        ' The dates are spliced in as written, so callers must pass them already formatted as SQL
        ' date literals. The range includes StartDate and excludes EndDate.
        If StartDate <> "" And EndDate <> "" Then
            strSQL = strSQL & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            WherePayDate = WherePayDate & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
            SaleDateQueryStr = SaleDateQueryStr & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        ' With neither a shop nor a date filter, these two fragments become a condition that
        ' matches nothing. strSQL is left without that guard.
        If Trim(WherePayDate) = "" Then
            WherePayDate = " AND 0=1"
            SaleDateQueryStr = " AND 0=1"
        End If

        Dim GroupBy As String
        GroupBy = " a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"

        Dim EndOfQuery As String = ""
        Dim TempPrimaryKeyForTable As String = ""
        Dim TempPrimaryKeyForTable2 As String = ""
        ' A suffix built from the current time, down to milliseconds, names every scratch table of
        ' this run. Each later query and each final drop must use the same suffix.
        TempPrimaryKeyForTable = (Now.Year.ToString & Now.Month.ToString & Now.Day.ToString & Now.Hour.ToString & Now.Minute.ToString & Now.Second.ToString & Now.Millisecond.ToString)
        Dim TempCostTable As String = "DummyCostTable_" & TempPrimaryKeyForTable

        ' AUTO_INCREMENT numbers the distinct group codes in code order, so codes A, B and C get
        ' ranks 1, 2 and 3. The main query sorts by this rank. The table is dropped first in case
        ' a leftover has the same name.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & TempPrimaryKeyForTable, objCnn)
        objDB.sqlExecute("create table DummyGroupOrdering_" & TempPrimaryKeyForTable & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductGroupCode varchar(100))", objCnn)
        objDB.sqlExecute("insert into DummyGroupOrdering_" & TempPrimaryKeyForTable & " (ProductGroupCode) select distinct(ProductGroupCode) from ProductGroup order by ProductGroupCode", objCnn)

        ' This builds the same rank table for department codes, which the main query uses as its
        ' secondary sort key.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & TempPrimaryKeyForTable, objCnn)
        objDB.sqlExecute("create table DummyDeptOrdering_" & TempPrimaryKeyForTable & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductDeptCode varchar(100))", objCnn)
        objDB.sqlExecute("insert into DummyDeptOrdering_" & TempPrimaryKeyForTable & " (ProductDeptCode) select distinct(ProductDeptCode) from ProductDept order by ProductDeptCode", objCnn)

        ' ProductStdCost receives the cost table's name. The main query joins that table on
        ' ProductID and reads TotalProductCost, so the table must exist before that query runs.
        ProductStdCost(TempCostTable, ShopID, SelMonth, SelYear, StartDate, EndDate, objCnn)
        Dim TempLinkQueryTable As String = "Flexible_" & TempPrimaryKeyForTable
        Dim sql As String

        objDB.sqlExecute("DROP TABLE IF EXISTS " & TempLinkQueryTable, objCnn)
        ' For each transaction and parent detail (OrderLinkID), this table holds the summed net
        ' and retail price of its linked child details. The main query adds these sums to the
        ' parent row and excludes the children, so a parent worth 100 with children worth 20
        ' reports 120.
        objDB.sqlExecute("create table if not exists " & TempLinkQueryTable & " (TransactionID int, ComputerID int, OrderLinkID int, TotalLinkPrice decimal(18,4), TotalLinkRetailPrice decimal(18,4), KEY KEYIndex(TransactionID,ComputerID,OrderLinkID))", objCnn)
        sql = "select a.TransactionID,a.ComputerID,x.OrderLinkID,SUM(b.SalePrice),Sum(b.TotalPrice) from ordertransaction a, orderdiscountdetail b,  orderproductlinkdetail x where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=x.OrderDetailID AND b.TransactionID=x.TransactionID AND b.ComputerID=x.ComputerID " & strSQL & " GROUP BY a.TransactionID,a.ComputerID,x.OrderLinkID"
        ' INSERT ... SELECT has no column list, so the select's column order must match the
        ' table's: the net sum goes to TotalLinkPrice and the TotalPrice sum goes to
        ' TotalLinkRetailPrice.
        objDB.sqlExecute("insert into " & TempLinkQueryTable & " " & sql, objCnn)

        Dim TempLinkQueryTableQty As String = "FlexibleQty_" & TempPrimaryKeyForTable
        objDB.sqlExecute("DROP TABLE IF EXISTS " & TempLinkQueryTableQty, objCnn)
        objDB.sqlExecute("create table if not exists " & TempLinkQueryTableQty & " (ProductID int, TotalQty decimal(18,4), KEY KEYIndex(ProductID))", objCnn)
        ' This totals units per product for set types 6 and 7 on completed, receipted orders. It
        ' is the divisor that spreads cost across those items in the non -1 costing path.
        sql = "select b.ProductID,SUM(b.Amount) from ordertransaction a, orderdetail b where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND a.TransactionStatusID=2 AND ReceiptID > 0 AND b.ProductSetType IN (6,7) " & strSQL & " GROUP BY ProductID"
        objDB.sqlExecute("insert into " & TempLinkQueryTableQty & " " & sql, objCnn)

        ' Both queries group by department and group and keep only status-2, receipted, unlinked
        ' details that have a discount-detail row. They sort by the group rank, then the
        ' department rank, because the output function detects group changes by comparing
        ' consecutive rows.
        If CostingType = -1 Then
            sql = "SELECT pd.ProductDeptCode,pg.ProductGroupCode, pd.ProductDeptName,pg.ProductGroupName,SUM(std.TotalProductCost*Amount) As TotalCost,SUM(Amount) AS Amount,SUM(TotalPrice) AS TotalPrice,SUM(IF(ProductSetType>=0,IF(z.TotalLinkPrice is NULL,TotalRetailPrice,TotalRetailPrice+z.TotalLinkRetailPrice),IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice,SUM(IF(z.TotalLinkPrice is NULL,SalePrice,SalePrice+z.TotalLinkPrice)) As SalePrice, SUM(MemberDiscount) AS MemberDiscount, SUM(StaffDiscount) AS StaffDiscount, SUM(CouponDiscount) AS CouponDiscount, SUM(VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(PricePromotionDiscount) AS PricePromotionDiscount FROM OrderTransaction a left outer join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID left outer join OrderDiscountDetail c ON b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID left outer join Products p ON b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID  left outer join DummyGroupOrdering_" & TempPrimaryKeyForTable & " g1 on pg.ProductGroupCode=g1.ProductGroupCode left outer join DummyDeptOrdering_" & TempPrimaryKeyForTable & " d1 ON pd.ProductDeptCode=d1.ProductDeptCode left outer join " & TempCostTable & " std ON b.ProductID=std.ProductID left outer join OrderProductLinkDetail x ON b.OrderDetailID=x.OrderDetailID AND b.TransactionID=x.TransactionID AND b.ComputerID=x.ComputerID left outer join " & TempLinkQueryTable & " z ON b.OrderDetailID=z.OrderLinkID AND b.TransactionID=z.TransactionID AND b.ComputerID=z.ComputerID WHERE x.ProductID is NULL AND TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType >= 0 AND c.SalePrice is not NULL " & strSQL & " group by pd.ProductDeptCode,pg.ProductGroupCode, pd.ProductDeptName,pg.ProductGroupName order by g1.GroupOrdering,d1.DeptOrdering"
        Else
            ' For set types 6 and 7, cost is the row's share of the product's total quantity. For
            ' example, amount 2 with TotalProductCost 300 and TotalQty 10 gives 60. Other rows use
            ' cost times amount.
            sql = "SELECT pd.ProductDeptCode,pg.ProductGroupCode, pd.ProductDeptName,pg.ProductGroupName,SUM(IF(ProductSetType = 6 Or ProductSetType = 7,(b.amount * std.TotalProductCost)/y.TotalQty,std.TotalProductCost * Amount)) As TotalCost,SUM(Amount) AS Amount,SUM(TotalPrice) AS TotalPrice,SUM(IF(ProductSetType>=0,IF(z.TotalLinkRetailPrice is NULL,TotalRetailPrice,TotalRetailPrice+z.TotalLinkRetailPrice),IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice,SUM(IF(z.TotalLinkPrice is NULL,SalePrice,SalePrice+z.TotalLinkPrice)) As SalePrice, SUM(MemberDiscount) AS MemberDiscount, SUM(StaffDiscount) AS StaffDiscount, SUM(CouponDiscount) AS CouponDiscount, SUM(VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(PricePromotionDiscount) AS PricePromotionDiscount FROM OrderTransaction a left outer join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID left outer join OrderDiscountDetail c ON b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID left outer join Products p ON b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID  left outer join DummyGroupOrdering_" & TempPrimaryKeyForTable & " g1 on pg.ProductGroupCode=g1.ProductGroupCode left outer join DummyDeptOrdering_" & TempPrimaryKeyForTable & " d1 ON pd.ProductDeptCode=d1.ProductDeptCode left outer join " & TempCostTable & " std ON b.ProductID=std.ProductID left outer join OrderProductLinkDetail x ON b.OrderDetailID=x.OrderDetailID AND b.TransactionID=x.TransactionID AND b.ComputerID=x.ComputerID left outer join " & TempLinkQueryTable & " z ON b.OrderDetailID=z.OrderLinkID AND b.TransactionID=z.TransactionID AND b.ComputerID=z.ComputerID left outer join " & TempLinkQueryTableQty & " y ON b.ProductID=y.ProductID WHERE x.ProductID is NULL AND TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType >= 0 AND c.SalePrice is not NULL " & strSQL & " group by pd.ProductDeptCode,pg.ProductGroupCode, pd.ProductDeptName,pg.ProductGroupName order by g1.GroupOrdering,d1.DeptOrdering"
        End If

        ' Each run writes the full query text to ErrorLog. Single quotes are doubled so the text
        ' survives as a SQL string literal.
        Dim strSQLError As String = "Insert INTO ErrorLog(ErrorTime, ErrorMessage) VALUES({d '2016-01-06'}, '" & Replace(sql, "'", "''") & "')"
        objDB.sqlExecute(strSQLError, objCnn)

        LodedDataList = objDB.List(sql, objCnn)

        Dim DataListTime As String = ""

        DataListTime = DataListTime & "<br>" & DateTimeUtil.CurrentDateTime

        ' The output function resets these values too. Afterwards grandTotal holds the summed
        ' non-null SalePrice across all rows.
        outputString = ""
        grandTotal = 0
        SaleCostReportByProductDeptOutput(outputString, grandTotal, VATTotal, ShowSummary, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, LodedDataList, objCnn)

        ' These drops run only if nothing above throws. An exception propagates to the caller and
        ' leaves the scratch tables in place.
        objDB.sqlExecute("DROP TABLE IF EXISTS " & TempLinkQueryTable, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS " & TempCostTable, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS " & TempLinkQueryTableQty, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & TempPrimaryKeyForTable, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & TempPrimaryKeyForTable, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayType_" & TempPrimaryKeyForTable, objCnn)

        Return outputString
    End Function

#End Region

End Class
