Imports POSMySQL.GlobalFunctions

Partial Public Class CostClass

#Region "Sale Cost By Product"

    ''' <summary>
    ''' Collects per-product quantities, prices, discounts and unit cost for the given range, shop
    ''' and optional bill. It passes them to SaleCostReportByProductOutput, then drops its working
    ''' tables and returns the text left in outputString.
    ''' </summary>
    Public Function SaleCostReportByProduct(ByRef PayTypeList As DataTable, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal ReportByBill As Boolean, ByVal ReportByProduct As Boolean, ByVal ReportByTime As Boolean, ByVal GroupByParam As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal DisplaySummary As Boolean, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim BillSQL As String = ""
        Dim CopyDBName As String


        Dim tmpQty As String
        Dim tmpAmount As String
        Dim tmpTotalPrice As String
        Dim tmpTotalRetailPrice As String
        Dim tmpSalePrice As String
        Dim tmpMemberDiscount As String
        Dim tmpStaffDiscount As String
        Dim tmpCouponDiscount As String
        Dim tmpVoucherDiscount As String
        Dim tmpOtherPercentDiscount As String
        Dim tmpEachProductOtherDiscount As String
        Dim tmpAdditionalRevenue As String
        Dim tmpPricePromotionDiscount As String
        Dim i, k As Integer
        Dim ShopListCode As String = ""
        Dim GroupByProduct As String = ""

        Dim objConfig As New BackOfficeClass.Configuration.CPreferences
        Dim objProductGroup As BackOfficeClass.Configuration.CCategory
        Dim objProductDept As BackOfficeClass.Configuration.CProductDept
        Dim dtProductGroup, dtProductDept As DataTable

        Dim dtReportObj As DataTable
        ' Row 0 of the preferences table is read directly, so at least one preferences row must
        ' exist.
        dtReportObj = objConfig.PropertyInfo(1, objCnn)   'Report Info

        Dim QueryString As String

        Dim ZeroString As String = ""
        Dim EnableNotInRevenue As Boolean
        Dim DummyCostTable, DummyExcludeTransactionTable, DummySaleSummary, DummyProductRevenue, DummyNoVAT As String
        Dim LoadProductSQL, NoExcludeString, NoExcludeString1 As String

        'Declare DataTable View
        Dim dtView As DataTable

        Dim tmpSaleQty, tmpVoidQty, tmpRefundQty, tmpGiftQty, tmpTotalDiscount, tmpFreeQty, tmppoType, tmpMMType, tmpWeight, tmpLocationID As Integer
        Dim SummaryCount, CategoryType, TotalRowCount, NoAttr, NoPT As Integer
        Dim path As String

        Dim CountPayType, CountPricePromotion, TotalView As Integer

        ' Same four-digit zero padding of the shop ID as the copy-table naming elsewhere in the
        ' class: ShopID 12 gives "0012", and a four-digit ID is used as is.
        If dtReportObj.Rows(0)("ImportDataToCopyTable") = 1 Then
            Dim LenX As Integer

            LenX = 4 - Len(ShopID.ToString)


            For i = 1 To LenX
                ZeroString = ZeroString & "0"
            Next

            CopyDBName = ZeroString & ShopID.ToString

        Else
            CopyDBName = ""
        End If

        EnableNotInRevenue = False

        ' A missing column or a value that will not convert to Boolean leaves EnableNotInRevenue
        ' False instead of failing the report.
        Try
            EnableNotInRevenue = dtReportObj.Rows(0)("EnableNotInRevenue")
        Catch ex As Exception
            EnableNotInRevenue = False
        End Try

        ' For all shops, builds a comma list of the IDs returned by GetProductLevel(-999),
        ' prefixed with 0: IDs 3 and 5 give "0,3,5". An empty result leaves the list empty. For
        ' one shop, the list is just that ID.
        If ShopID = 0 Then


            objProductGroup = New BackOfficeClass.Configuration.CCategory
            dtProductGroup = objProductGroup.GetProductLevel(-999, objCnn)


            For i = 0 To dtProductGroup.Rows.Count - 1

                ShopListCode = ShopListCode & "," & dtProductGroup.Rows(i)("ProductLevelID").ToString

            Next


            If ShopListCode <> "" Then
                ShopListCode = "0" & ShopListCode
            End If


        Else
            ShopListCode = ShopID.ToString
        End If

        'Sale Transaction---------------------------------------------
        If TransactionID > 0 And ComputerID > 0 Then

            ' Restricts the report to one bill only when both IDs are positive. BillSQL
            ' accumulates the sale filters used by both queries below.
            BillSQL = BillSQL & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If

        'Receive Payment Criteria
        Dim WherePayDate As String = ""
        Dim SaleDateQueryStr As String = ""

        ' The shop filter uses ShopListCode, which for a positive ShopID is that ID alone.
        If ShopID > 0 Then
            BillSQL = BillSQL & " AND a.ShopID IN (" & ShopListCode & ")"
            WherePayDate = WherePayDate & " AND ShopID IN (" & ShopListCode & ")"
            SaleDateQueryStr = SaleDateQueryStr & " AND a.ShopID IN (" & ShopListCode & ")"

        End If

        '---- Receive Payment------
        If StartDate <> "" And EndDate <> "" Then
            ' The range is half-open: StartDate is included and EndDate excluded. Both are
            ' inserted as written, so they must already be SQL expressions.
            BillSQL = BillSQL & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"

            WherePayDate = WherePayDate & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"

            SaleDateQueryStr = SaleDateQueryStr & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"

        End If

        ' With no shop and no full date range, the payment and sale-date criteria become an
        ' always-false condition; BillSQL is left as it is.
        If Trim(WherePayDate) = "" Then
            WherePayDate = " AND 0=1"
            SaleDateQueryStr = " AND 0=1"
        End If

        Dim GroupByField, ProductNameStr As String
        Dim UniqueID As String

        GroupByField = " a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"
        ' ProductNameForReport picks the product name column by LangID. The alias keeps the output
        ' column named ProductName whichever column is chosen.
        ProductNameStr = "p." & ProductNameForReport(LangID, objCnn) & " As ProductName"

        Dim CriteriaString As String = ""
        Dim RwPayReceiveEndDateCriteria As String = ""


        'INITIALIZE  TABLE NAMES


        UniqueID = Now.Year.ToString & Now.Month.ToString & Now.Day.ToString & Now.Hour.ToString & Now.Minute.ToString & Now.Second.ToString & Now.Millisecond.ToString
        ' Working table names carry a suffix built from the current time down to milliseconds, so
        ' runs started at different moments use different names. The main query reads ProductID
        ' and TotalProductCost from DummyCostTable as std, after ProductStdCost has been given
        ' that name.
        DummyCostTable = "DummyCostTable_" & UniqueID

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & UniqueID, objCnn)
        ' The auto-increment key numbers the distinct group codes in code order (codes A, B, C get
        ' 1, 2, 3), so the main query can sort groups by GroupOrdering rather than by ID.
        objDB.sqlExecute("create table DummyGroupOrdering_" & UniqueID & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductGroupCode varchar(100))", objCnn)
        objDB.sqlExecute("insert into DummyGroupOrdering_" & UniqueID & " (ProductGroupCode) select distinct(ProductGroupCode) from ProductGroup order by ProductGroupCode", objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & UniqueID, objCnn)
        ' Department codes are numbered the same way, giving the second sort key of the main
        ' query.
        objDB.sqlExecute("create table DummyDeptOrdering_" & UniqueID & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductDeptCode varchar(100))", objCnn)
        objDB.sqlExecute("insert into DummyDeptOrdering_" & UniqueID & " (ProductDeptCode) select distinct(ProductDeptCode) from ProductDept order by ProductDeptCode", objCnn)


        'Static Cost
        ProductStdCost(DummyCostTable, ShopID, SelMonth, SelYear, StartDate, EndDate, objCnn)


        Dim FlexibleSalePrice As String

        FlexibleSalePrice = "Flexible_" & UniqueID



        'Flexible Price
        ' generate dummy flexiblesaleprice
        objDB.sqlExecute("DROP TABLE IF EXISTS " & FlexibleSalePrice, objCnn)
        ' Per bill and OrderLinkID, holds the summed prices of the lines linked to that order
        ' line. Values go in by position, so SUM(SalePrice) lands in TotalLinkPrice and
        ' SUM(TotalPrice) in TotalLinkRetailPrice. The key serves the main query's join on the
        ' three IDs.
        objDB.sqlExecute("create table if not exists " & FlexibleSalePrice & " (TransactionID int, ComputerID int, OrderLinkID int, TotalLinkPrice decimal(18,4), TotalLinkRetailPrice decimal(18,4), KEY KEYIndex(TransactionID,ComputerID,OrderLinkID))", objCnn)

        ' Only BillSQL filters this query; transaction and order status are checked in the main
        ' query, on the parent line.
        QueryString = "select a.TransactionID,a.ComputerID,x.OrderLinkID,SUM(b.SalePrice),Sum(b.TotalPrice) from ordertransaction a, " & _
                        "orderdiscountdetail b,  orderproductlinkdetail x " & _
                        "where a.TransactionID=b.TransactionID AND " & _
                        "a.ComputerID=b.ComputerID AND " & _
                        "b.OrderDetailID=x.OrderDetailID AND " & _
                        "b.TransactionID=x.TransactionID AND " & _
                        "b.ComputerID=x.ComputerID " & BillSQL & " GROUP BY a.TransactionID,a.ComputerID,x.OrderLinkID"

        objDB.sqlExecute("insert into " & FlexibleSalePrice & " " & QueryString, objCnn)


        ' Keeps only lines with no row of their own in OrderProductLinkDetail, and adds to each
        ' such line the totals of the lines linked to it through z. A line sold at 100 with linked
        ' lines of 20 and 30 reports SalePrice 150. Rows are grouped per product and VAT type and
        ' sorted by group code order, then department code order, name and unit cost.
        QueryString = "SELECT OtherFoodName,ProductSetType,b.VATType, p.ProductID,p.ProductCode," & ProductNameStr & _
            ", pd.ProductDeptCode,pg.ProductGroupCode, pd.ProductDeptName,pg.ProductGroupName,std.TotalProductCost As CostPerUnit," & _
            "SUM(Amount) AS Amount,SUM(TotalPrice) AS TotalPrice," & _
            "SUM(IF(ProductSetType>=0,IF(z.TotalLinkPrice is NULL,TotalRetailPrice,TotalRetailPrice+z.TotalLinkRetailPrice),IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice," & _
            "SUM(IF(z.TotalLinkPrice is NULL,SalePrice,SalePrice+z.TotalLinkPrice)) As SalePrice, " & _
            "SUM(MemberDiscount) AS MemberDiscount, SUM(StaffDiscount) AS StaffDiscount, " & _
            "SUM(CouponDiscount) AS CouponDiscount, SUM(VoucherDiscount) AS VoucherDiscount," & _
            " SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, " & _
            "SUM(PricePromotionDiscount) AS PricePromotionDiscount" & _
            "  FROM OrderTransaction a left outer join OrderDetail b ON " & _
            "a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" & _
            " left outer join OrderDiscountDetail c ON" & _
            " b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND " & _
            "b.ComputerID=c.ComputerID" & _
            " left outer join Products p ON b.ProductID=p.ProductID" & _
            " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" & _
            " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " & _
            " left outer join DummyGroupOrdering_" & UniqueID & " g1 on pg.ProductGroupCode=g1.ProductGroupCode" & _
            " left outer join DummyDeptOrdering_" & UniqueID & " d1 ON pd.ProductDeptCode=d1.ProductDeptCode" & _
            " left outer join " & DummyCostTable & " std ON b.ProductID=std.ProductID" & _
            " left outer join OrderProductLinkDetail x ON b.OrderDetailID=x.OrderDetailID AND b.TransactionID=x.TransactionID AND b.ComputerID=x.ComputerID" & _
            " left outer join " & FlexibleSalePrice & " z ON b.OrderDetailID=z.OrderLinkID AND b.TransactionID=z.TransactionID AND b.ComputerID=z.ComputerID" & _
            " WHERE x.ProductID is NULL AND " & _
            "TransactionStatusID=2 AND OrderStatusID IN (1,5) AND ReceiptID > 0 AND ProductSetType >= 0 " & BillSQL & _
            " group by OtherFoodName,ProductSetType,b.VATType,p.ProductID, p.ProductCode,p.ProductName, pd.ProductDeptCode,pg.ProductGroupCode, pd.ProductDeptName,pg.ProductGroupName order by g1.GroupOrdering,d1.DeptOrdering,p.ProductName,std.TotalProductCost"
        ' dtView holds one row per product grouping and is the only query result handed to the
        ' output step.
        dtView = objDB.List(QueryString, objCnn)

        Dim sqlString, strShowProceedDate As String

        sqlString = "Insert INTO ErrorLog(ErrorTime, ErrorMessage) VALUES({d '2016-01-06'}, '" & Replace(QueryString, "'", "''") & "')"

        strShowProceedDate = "<br>" & DateTimeUtil.CurrentDateTime

        ' outputString and grandTotal start as empty and zero before being passed to the output
        ' step.
        outputString = ""
        grandTotal = 0.0

        ' VATTotal is passed through from the caller. The value returned at the end is whatever
        ' outputString holds after this call.
        SaleCostReportByProductOutput(outputString, grandTotal, VATTotal, ShowSummary, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, SelMonth, SelYear, dtView, objCnn)

        '---------------------------------------------------

        objDB.sqlExecute("DROP TABLE IF EXISTS " & FlexibleSalePrice, objCnn)

        ' Working tables are dropped by the same names they were created with, including the
        ' UniqueID suffix where one was used. IF EXISTS lets drops of tables this run never
        ' created pass without error.
        objDB.sqlExecute("DROP TABLE IF EXISTS " & DummyCostTable, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType_" & UniqueID, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleSummary", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyNoVAT", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue1", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyUsedPackage", objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & UniqueID, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & UniqueID, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayType_" & UniqueID, objCnn)

        Return outputString

    End Function

#End Region

End Class
