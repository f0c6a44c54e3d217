Imports System
Imports System.Data
Imports System.Data.SqlClient

Imports MySql.Data.MySqlClient

Imports BackOfficeClass
Imports pRoMiSeUtil
Imports POSMySQL
Imports POSMySQL.GlobalFunctions
Imports POSMySQL.POSControl
Imports POSDBSQLFront

Partial Public Class CostClass

#Region "Sale By Product"
    ''' <summary>
    ''' Builds the product sales-and-cost report by staging several work tables in MySQL, running
    ''' one aggregate query over them, and passing the rows to SaleCostReportByProductOutputOld,
    ''' which renders them into outputString. The transaction, shop and date filter fragments are
    ''' built first. They are reused in both the link-price staging query and the main query, so the
    ''' two stay limited to the same transactions. The work tables share a timestamp suffix taken
    ''' once per call, and all of them must be filled before the main query runs. Every work table
    ''' is dropped after rendering, and the rendered string is also returned.
    ''' </summary>
    Public Function SaleCostReportByProductOld(ByRef PayTypeList As DataTable, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal ReportByBill As Boolean, ByVal ReportByProduct As Boolean, ByVal ReportByTime As Boolean, ByVal GroupByParam As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal DisplaySummary As Boolean, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal objCnn As MySqlConnection) As String

        Dim WhereStatement As String = ""
        Dim SaleDB As String
        Dim j As Integer
        Dim EnableNotInRevenue As Boolean

        Dim ShopCode As String
        Dim ShopList As String = ""
        Dim ShopListCode As String = ""


        ' When the ImportDataToCopyTable preference is 1, SaleDB becomes ShopID left-padded with
        ' zeros to four characters. For ShopID 25 the loop runs for j = 1 to 2 and yields "0025".
        ' Otherwise SaleDB is empty.
        Dim objPref As New BackOfficeClass.Configuration.CPreferences
        Dim dtPref As DataTable = objPref.PropertyInfo(1, objCnn)
        If dtPref.Rows(0)("ImportDataToCopyTable") = 1 Then
            For j = 1 To 4 - Len(ShopID.ToString)
                ShopCode = ShopCode & "0"
            Next
            SaleDB = ShopCode & ShopID.ToString
        Else
            SaleDB = ""
        End If

        ' EnableNotInRevenue falls back to False when the preference column is absent or cannot be
        ' converted, so a missing setting does not abort the report.
        EnableNotInRevenue = False
        Try
            EnableNotInRevenue = dtPref.Rows(0)("EnableNotInRevenue")
        Catch ex As Exception
            EnableNotInRevenue = False
        End Try

        ' For ShopID 0 the list holds every ProductLevelID returned for -999, prefixed with 0. IDs
        ' 1 and 3 give ",1,3" and then "0,1,3". An empty result leaves the list empty, without the
        ' leading 0.
        If ShopID = 0 Then
            Dim objCat As New BackOfficeClass.Configuration.CCategory
            Dim dtCat As DataTable = objCat.GetProductLevel(-999, objCnn)
            For j = 0 To dtCat.Rows.Count - 1
                ShopListCode = ShopListCode & "," & dtCat.Rows(j)("ProductLevelID").ToString
            Next
            If ShopListCode <> "" Then
                ShopListCode = "0" & ShopListCode
            End If
        Else
            ShopListCode = ShopID.ToString
        End If

        ' The single-receipt filter is added only when both keys are positive. Either key at zero
        ' leaves all transactions in scope.
        If TransactionID > 0 And ComputerID > 0 Then
            WhereStatement = WhereStatement & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If

        Dim SaleDateQueryStr As String
        Dim WherePayDate As String

        ' The shop filter is appended only for a positive ShopID, so with ShopID 0 no shop
        ' restriction reaches the queries built below.
        If ShopID > 0 Then

            WhereStatement = WhereStatement & " AND a.ShopID IN (" & ShopListCode & ")"
            WherePayDate = WherePayDate & " AND ShopID IN (" & ShopListCode & ")"
            SaleDateQueryStr = SaleDateQueryStr & " AND a.ShopID IN (" & ShopListCode & ")"

        End If


        ' StartDate and EndDate are pasted straight into the SQL, so they must arrive already
        ' written as SQL date literals. The range includes the start and excludes the end.
        If StartDate <> "" And EndDate <> "" Then

            WhereStatement = WhereStatement & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            WherePayDate = WherePayDate & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
            SaleDateQueryStr = SaleDateQueryStr & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"

        End If

        ' With neither a shop nor a date filter, WherePayDate and SaleDateQueryStr get the
        ' always-false clause 0=1, so queries that use them return no rows.
        If Trim(WherePayDate) = "" Then
            WherePayDate = " AND 0=1" 'block showing of Payment Type Summary
            SaleDateQueryStr = " AND 0=1"
        End If

        Dim GroupByField As String
        GroupByField = " a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"

        Dim ProductNameStr As String
        ProductNameStr = "p." & ProductNameForReport(LangID, objCnn) & " As ProductName"

        Dim dbName As String = ""
        Dim tbName As String
        Dim NoCostProductList As String = ""
        Dim tempDateTime As String

        ' Joins the current time parts without padding to give this call's work tables their own
        ' names. The same suffix is needed again in the joins and in the drops at the end.
        tempDateTime = (Now.Year().ToString + Now.Month().ToString + Now.Day().ToString + Now.Hour().ToString + Now.Minute().ToString + Now.Second().ToString + Now.Millisecond().ToString)

        tbName = "DummyCostTable_" & tempDateTime

        ' Each ordering table numbers the distinct codes 1, 2, 3 in code order through
        ' AUTO_INCREMENT. The main query sorts by that number, which lists groups and departments
        ' by code.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & tempDateTime, objCnn)
        objDB.sqlExecute("create table DummyGroupOrdering_" & tempDateTime & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductGroupCode varchar(100))", objCnn)
        objDB.sqlExecute("insert into DummyGroupOrdering_" & tempDateTime & " (ProductGroupCode) select distinct(ProductGroupCode) from ProductGroup order by ProductGroupCode", objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & tempDateTime, objCnn)
        objDB.sqlExecute("create table DummyDeptOrdering_" & tempDateTime & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductDeptCode varchar(100))", objCnn)
        objDB.sqlExecute("insert into DummyDeptOrdering_" & tempDateTime & " (ProductDeptCode) select distinct(ProductDeptCode) from ProductDept order by ProductDeptCode", objCnn)

        ' The main query joins this table on ProductID and reads its TotalProductCost as
        ' CostPerUnit, so it has to be filled before that query runs.
        ProductStdCost(tbName, ShopID, SelMonth, SelYear, StartDate, EndDate, objCnn)

        Dim dbNameSum As String
        Dim tbNameSum As String

        tbNameSum = "Flexible_" & tempDateTime

        objDB.sqlExecute("DROP TABLE IF EXISTS " & tbNameSum, objCnn)
        ' Holds the summed SalePrice of the linked order lines for each transaction, computer and
        ' OrderLinkID. The index on those three columns serves the join back to OrderDetail below.
        objDB.sqlExecute("create table if not exists " & tbNameSum & " (TransactionID int, ComputerID int, OrderLinkID int, TotalLinkPrice decimal(18,4), KEY KEYIndex(TransactionID,ComputerID,OrderLinkID))", objCnn)

        Dim LinkPriceSQL As String
        ' Uses the same WhereStatement as the main query, so the linked prices come from the same
        ' transactions, shops and dates.
        LinkPriceSQL = "select a.TransactionID,a.ComputerID,x.OrderLinkID,SUM(b.SalePrice) from ordertransaction a, orderdiscountdetail b, " & _
                             " orderproductlinkdetail x" & _
                             " where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND" & _
                             " b.OrderDetailID=x.OrderDetailID AND" & _
                             " b.TransactionID=x.TransactionID AND" & _
                             " b.ComputerID=x.ComputerID " & WhereStatement & _
                             " GROUP BY a.TransactionID,a.ComputerID,x.OrderLinkID"

        objDB.sqlExecute("insert into " & tbNameSum & " " & LinkPriceSQL, objCnn)

        Dim SQLCommand As String
        ' Lines listed in OrderProductLinkDetail are dropped by x.ProductID IS NULL. Their prices
        ' reach the report only through z.TotalLinkPrice, which is added to the parent line: a
        ' parent with SalePrice 100 and linked lines summing 20 reports 120. The c.SalePrice IS
        ' NOT NULL test keeps only lines that have a discount detail row. Rows are grouped per
        ' product, VAT type and set type, then ordered by group rank, department rank and name.
        SQLCommand = "SELECT OtherFoodName,ProductSetType,b.VATType, p.ProductID,p.ProductCode," & ProductNameStr & _
        ", pd.ProductDeptCode,pg.ProductGroupCode, pd.ProductDeptName,pg.ProductGroupName,std.TotalProductCost As CostPerUnit," & _
        "SUM(Amount) AS Amount," & _
        "SUM(TotalPrice) AS TotalPrice," & _
        "SUM(IF(ProductSetType>=0,IF(z.TotalLinkPrice is NULL,TotalRetailPrice,TotalRetailPrice+z.TotalLinkPrice),IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice," & _
        "SUM(IF(z.TotalLinkPrice is NULL,SalePrice,SalePrice+z.TotalLinkPrice)) As SalePrice," & _
        " SUM(MemberDiscount) AS MemberDiscount," & _
        " SUM(StaffDiscount) AS StaffDiscount," & _
        " SUM(CouponDiscount) AS CouponDiscount," & _
        " SUM(VoucherDiscount) AS VoucherDiscount," & _
        " SUM(c.OtherPercentDiscount) AS OtherPercentDiscount," & _
        " SUM(EachProductOtherDiscount) AS EachProductOtherDiscount," & _
        " SUM(PricePromotionDiscount) AS PricePromotionDiscount " & _
        "FROM OrderTransaction a " & _
        "left outer join OrderDetail b ON a.TransactionID=b.TransactionID " & _
        "AND a.ComputerID=b.ComputerID " & _
        "left outer join OrderDiscountDetail c ON b.OrderDetailID=c.OrderDetailID " & _
        "AND b.TransactionID=c.TransactionID " & _
        "AND b.ComputerID=c.ComputerID " & _
        "left outer join Products p ON b.ProductID=p.ProductID " & _
        "left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID " & _
        "left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " & _
        " left outer join DummyGroupOrdering_" & tempDateTime & " g1 on pg.ProductGroupCode=g1.ProductGroupCode " & _
        "left outer join DummyDeptOrdering_" & tempDateTime & " d1 ON pd.ProductDeptCode=d1.ProductDeptCode " & _
        "left outer join " & tbName & " std ON b.ProductID=std.ProductID " & _
        "left outer join OrderProductLinkDetail x ON b.OrderDetailID=x.OrderDetailID " & _
        "AND b.TransactionID=x.TransactionID " & _
        "AND b.ComputerID=x.ComputerID " & _
        "left outer join " & tbNameSum & " z ON b.OrderDetailID=z.OrderLinkID " & _
        "AND b.TransactionID=z.TransactionID " & _
        "AND b.ComputerID=z.ComputerID " & _
        "WHERE x.ProductID is NULL AND TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType >= 0 AND c.SalePrice is not NULL " & WhereStatement & _
        " group by OtherFoodName,ProductSetType,b.VATType,p.ProductID, p.ProductCode,p.ProductName, pd.ProductDeptCode,pg.ProductGroupCode, pd.ProductDeptName,pg.ProductGroupName" & _
        " order by g1.GroupOrdering,d1.DeptOrdering,p.ProductName,std.TotalProductCost"

        Dim dt As DataTable = objDB.List(SQLCommand, objCnn)

        Dim strShowProceedDate As String
        strShowProceedDate = strShowProceedDate & "<br>" & DateTimeUtil.CurrentDateTime

        ' The ByRef outputs are reset before rendering so a caller's earlier values do not carry
        ' into the totals.
        outputString = ""
        grandTotal = 0
        SaleCostReportByProductOutputOld(outputString, grandTotal, VATTotal, ShowSummary, GrayBGColor, AdminBGColor, ShopID, ViewOption, _
                                      StartDate, EndDate, SelMonth, SelYear, dt, objCnn)

        ' Every DROP uses IF EXISTS, so a name that was not created in this call is skipped
        ' without error. The suffixed names must match the ones created above.
        objDB.sqlExecute("DROP TABLE IF EXISTS " & tbNameSum, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS " & tbName, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType_" & tempDateTime, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleSummary", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyNoVAT", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue1", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyUsedPackage", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & tempDateTime, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & tempDateTime, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayType_" & tempDateTime, objCnn)

        Return outputString
    End Function

#End Region

End Class
