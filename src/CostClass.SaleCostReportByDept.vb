Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSMySQL.POSDBFunction
Imports System.Math
Imports BackOfficeClass.Configuration
Imports BackOfficeClass.CPBO

Partial Public Class CostClass

#Region "Declare Objects"
#End Region

    ''' <summary>
    ''' Builds a sales and cost summary grouped by product department and group, for one shop or all
    ''' shops, a date range and optionally one bill. It stages per-bill and per-line totals in
    ''' working tables and derives a cost per product. It then joins everything in one grouped query
    ''' and drops the working tables before returning the grouped rows. PayByCreditMoney is filled
    ''' with credit-money payments per pay type.
    ''' </summary>
    Public Function SaleCostReportByDept(ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByRef PaymentResult As DataTable, ByRef PayByCreditMoney As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim resultDT As DataTable
        Dim i As Integer
        Dim SqlStr As String
        Dim WhereStr As String = ""
        Dim WherePayDate As String
        Dim SaleDateQueryStr As String
        Dim GroupByStr As String


        Dim objPref As New CPreferences
        Dim dtPref As DataTable

        Dim CopySaleTableExtention As String
        Dim CopySaleTableExtentionZero As String

        dtPref = objPref.PropertyInfo(1, objCnn)
        ' When the preference says sales are imported into copy tables, every sale table name gets
        ' the shop ID left-padded with zeros to four digits: ShopID 7 gives "0007" and 123 gives
        ' "0123". An ID of four or more digits is used unpadded because the loop does not run.
        ' Otherwise the plain table names are used.
        If dtPref.Rows(0)("ImportDataToCopyTable") = 1 Then
            For i = 1 To 4 - Len(ShopID.ToString())
                CopySaleTableExtentionZero = CopySaleTableExtentionZero & "0"
            Next
            CopySaleTableExtention = CopySaleTableExtentionZero & ShopID.ToString()
        Else
            CopySaleTableExtention = ""
        End If

        ' A single bill is selected only when both TransactionID and ComputerID are positive; one
        ' of them alone adds no filter.
        If TransactionID > 0 And ComputerID > 0 Then
            WhereStr = WhereStr + " AND ( a.TransactionID = " + TransactionID.ToString + " AND a.ComputerID = " + ComputerID.ToString + ")"
        End If

        ' The same shop and date criteria are kept in three forms because the payment query
        ' filters unprefixed ShopID and PayDate, while the sale queries use alias a. Only WhereStr
        ' carries the bill filter.
        If ShopID > 0 Then
            WhereStr = WhereStr + " AND a.ShopID IN (" + ShopID.ToString() + ")"
            WherePayDate = WherePayDate + " AND ShopID IN (" + ShopID.ToString() + ")"
            SaleDateQueryStr = SaleDateQueryStr + " AND a.ShopID IN (" + ShopID.ToString() + ")"
        End If

        ' The range includes StartDate and excludes EndDate. Both are spliced into the SQL
        ' unchanged, so they must already be valid SQL expressions.
        If StartDate <> "" And EndDate <> "" Then
            WhereStr = WhereStr + " AND (a.SaleDate >= " + StartDate + " AND a.SaleDate < " + EndDate + ")"
            WherePayDate = WherePayDate + " AND (PayDate >= " + StartDate + " AND PayDate < " + EndDate + ")"
            SaleDateQueryStr = SaleDateQueryStr + " AND (a.SaleDate >= " + StartDate + " AND a.SaleDate < " + EndDate + ")"
        End If

        ' With neither a shop nor a full date range, the payment query and the per-line pre-VAT
        ' query get an always-false condition and return no rows. WhereStr is not forced, so the
        ' other queries still run without those filters.
        If Trim(WherePayDate) = "" Then
            WherePayDate = " AND 0=1"
            SaleDateQueryStr = " AND 0=1"
        End If

        GroupByStr = " a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"

        Dim strTransactionStatusID As String = ""

        ' Totals credit-money payments with status 2 per pay type. The pay type name comes from a
        ' left join, so payments whose type has no paytype row still appear, with a null name.
        SqlStr = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney" + CopySaleTableExtention + " a left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " + WherePayDate + " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"
        PayByCreditMoney = objDB.List(SqlStr, objCnn)


        ' Per bill, computer, VAT type and customer count, sums line SalePrice into
        ' TotalProductSale. The main query divides bill-level amounts by this total to give each
        ' line its share: lines of 60 and 40 under one VAT type make 100, so a bill discount of 10
        ' puts 6 on the first and 4 on the second.
        SqlStr = "select a.TransactionID,a.ComputerID,b.VATType,NoCustomer,SUM(c.SalePrice) AS TotalExcludePrice FROM OrderTransaction" + CopySaleTableExtention + " a, OrderDetail" + CopySaleTableExtention + " b, OrderDiscountDetail" + CopySaleTableExtention + " c WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,-6) AND b.OrderStatusID IN (1,5) " + WhereStr + " GROUP BY a.TransactionID,a.ComputerID,b.VATType,NoCustomer"

        ' The working table is dropped and recreated on each run so rows from an earlier call
        ' cannot mix in. The insert relies on the select's column order matching the table's.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport", objCnn)
        objDB.sqlExecute("create table DummySaleReport (TransactionID int, ComputerID int, VATType tinyint, NoCustomer int ,TotalProductSale decimal(18,4))", objCnn)
        objDB.sqlExecute("insert into DummySaleReport " + SqlStr, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyServiceCharge", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleBeforeVAT", objCnn)

        ' Gives one row per sold line with its TotalRetailPrice, or 0 when its OrderStatusID is
        ' not 1. This uses SaleDateQueryStr, so the single-bill filter does not apply here, and
        ' lines with status 9 are included.
        SqlStr = "select a.transactionid,a.computerid,b.OrderDetailID,b.HasServiceCharge,IF(b.OrderStatusID = 1,c.TotalRetailPrice,0) AS SalePriceBeforeVAT  FROM ordertransaction" + CopySaleTableExtention + " a, orderdetail" + CopySaleTableExtention + " b , orderdiscountdetail" + CopySaleTableExtention + " c WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,-6) AND b.OrderStatusID IN (1,5,9) AND a.TransactionStatusID=2 " + SaleDateQueryStr

        objDB.sqlExecute("create table DummySaleBeforeVAT (TransactionID int, ComputerID int, OrderDetailID int, HasServiceCharge int, SaleBeforeVAT decimal(18,6))", objCnn)
        ' The primary key on the three IDs makes each line appear once here, so the main query's
        ' inner join to this table keeps one row per line and can use the key as an index.
        objDB.sqlExecute("ALTER TABLE DummySaleBeforeVAT ADD PRIMARY KEY (TransactionID,ComputerID,OrderDetailID)", objCnn)
        objDB.sqlExecute("insert into DummySaleBeforeVAT " + SqlStr, objCnn)

        ' Per bill, adds up the pre-VAT amounts of lines flagged for service charge. The main
        ' query spreads the bill's ServiceCharge over those lines by share: lines of 200 and 300
        ' with a charge of 50 get 20 and 30.
        SqlStr = "select transactionid,computerid,sum(SaleBeforeVAT) as TotalSaleBeforeVAT from DummySaleBeforeVAT WHERE HasServiceCharge=1 GROUP BY TransactionID,ComputerID"
        objDB.sqlExecute("create table DummyServiceCharge (TransactionID int, ComputerID int, TotalSaleBeforeVAT decimal(18,6))", objCnn)
        objDB.sqlExecute("ALTER TABLE DummyServiceCharge ADD PRIMARY KEY (TransactionID,ComputerID)", objCnn)
        objDB.sqlExecute("insert into DummyServiceCharge " + SqlStr, objCnn)


        Dim ConfigStdCostQi As Integer = 0
        Dim dt As DataTable
        ' The Qi costing mode is on only when exactly one matching property row exists and its
        ' value is 1. No row, several rows or another value leave ConfigStdCostQi at 0.
        dt = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=3 AND KeyID=1", objCnn)
        If dt.Rows.Count = 1 Then
            If dt.Rows(0)("PropertyValue") = 1 Then
                ConfigStdCostQi = dt.Rows(0)("PropertyValue")
            End If
        End If

        ' StdCostTable is dropped at the end whichever branch runs; DROP TABLE IF EXISTS tolerates
        ' its absence when the Qi branch did not run.
        Dim StdCostTable As String
        StdCostTable = "DummyStdCost_Std"
        If ConfigStdCostQi = 1 Then
            ' Explodes each active product into the materials of its current component group
            ' (EndDate null). Products with ProductSet 0, 3 or 5 take their components directly.
            ' ProductSet 1 products go one level further, into the components of each component,
            ' multiplying the amounts: 2 units of a component that uses 0.5 kg of a material gives
            ' 1.0 kg. UNION keeps only distinct rows.
            SqlStr = "select a.ProductID,ProductSet, c.MaterialID, c.MaterialAmount, c.UnitSmallID, a.Deleted from Products a left outer join pcomponentgroup b on a.productid=b.productid left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid where b.EndDate is NULL and a.deleted=0 and ProductSet IN (0,3,5) " + _
            "UNION select a.ProductID,a.ProductSet, e.MaterialID, c.MaterialAmount*e.MaterialAmount AS MaterialAmount, e.UnitSmallID, a.Deleted from Products a left outer join pcomponentgroup b on a.productid=b.productid left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid left outer join pcomponentgroup d ON c.materialid=d.productid left outer join productcomponent e ON d.pgroupid=e.pgroupid and d.ProductID=e.ProductID where b.EndDate is NULL and a.deleted=0 and a.ProductSet IN (1)"
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts1_Costing_Qi", objCnn)
            objDB.sqlExecute("create table IF NOT EXISTS DummyProducts1_Costing_Qi (ProductID int, ProductSet tinyint, MaterialID int, MaterialAmount decimal(18,4), UnitSmallID int, Deleted bit)", objCnn)
            objDB.sqlExecute("insert into DummyProducts1_Costing_Qi " + SqlStr, objCnn)

            ' Adds up the amounts of the same material per product, so a material reached through
            ' two components ends up in one row with the combined amount.
            SqlStr = "select ProductID,ProductSet,a.MaterialID,SUM(MaterialAmount) AS MaterialAmount,a.UnitSmallID,a.Deleted from DummyProducts1_Costing_Qi a left outer join Materials m ON a.MaterialID=m.MaterialID WHERE 0=0 group by ProductID,ProductSet,MaterialID,UnitSmallID,Deleted"
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts_Costing_Qi", objCnn)
            objDB.sqlExecute("create table if not exists DummyProducts_Costing_Qi (ProductID int, ProductSet tinyint, MaterialID int, MaterialAmount decimal(18,4), UnitSmallID int, Deleted bit)", objCnn)
            objDB.sqlExecute("insert into DummyProducts_Costing_Qi " + SqlStr, objCnn)
            objDB.sqlExecute("ALTER TABLE DummyProducts_Costing_Qi ADD INDEX (ProductID)", objCnn)
            ' The cost query below reads DummyStdCost_Std, the same name held in StdCostTable, so
            ' per-material prices must be in that table once this call returns.
            MaterialStdCost(StdCostTable, SelMonth, SelYear, ShopID, objCnn)
            ' Cost per product is the sum of amount times PricePerUnit over its materials: 1.0 kg
            ' at 30 plus 0.2 L at 50 gives 40. A material with no price row gives a null term,
            ' which SUM skips.
            SqlStr = "select ProductID,SUM(a.MaterialAmount*b.PricePerUnit) AS TotalProductCost from DummyProducts_Costing_Qi a left outer join DummyStdCost_Std b ON a.MaterialID=b.MaterialID group by a.ProductID"
        Else
            ' Without the Qi mode, costs come straight from ProductCostTable. They are matched by
            ' ProductCode when that table has no ProductID column; otherwise the rows of the cost
            ' group chosen for this shop, month and year are taken.
            If objPref.CheckColumnExist("ProductCostTable", "ProductID", objCnn) = False Then
                SqlStr = "select ProductID,ProductCost from Products a, ProductCostTable b where a.ProductCode=b.ProductCode"
            Else
                Dim ProductCostGroupID As Integer
                ProductCostGroupID = GetProductCostGroupID(ShopID, SelMonth, SelYear, objCnn)
                SqlStr = "Select ProductID, ProductCost From ProductCostTable Where ProductCostGroupID = " & ProductCostGroupID
            End If
        End If
        ' Either branch yields ProductID and a cost, inserted by position into one table, so the
        ' main query joins a single cost source. The index on ProductID serves that join.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts_StdCost_Qi", objCnn)
        objDB.sqlExecute("create table if not exists DummyProducts_StdCost_Qi (ProductID int, TotalProductCost decimal(18,4))", objCnn)
        objDB.sqlExecute("insert into DummyProducts_StdCost_Qi " + SqlStr, objCnn)
        objDB.sqlExecute("ALTER TABLE DummyProducts_StdCost_Qi ADD INDEX (ProductID)", objCnn)

        ' Groups sold lines by department and group. ProductCost is quantity times per-unit cost.
        ' Service charge and its VAT are the line's share, DummySaleBeforeVAT over
        ' DummyServiceCharge. Lines without the flag take 0, so a null from the left join is never
        ' used. Bill discount and VAT are prorated by SalePrice over TotalProductSale. The inner
        ' join on VATType keeps only lines whose bill has a matching row in DummySaleReport. For
        ' VAT type -1, TotalPriceBeforeVAT scales the net after discounts by 100/(100+VATPercent):
        ' 107 at 7 percent gives 100.
        SqlStr = "SELECT p.ProductDeptID,pd.ProductGroupID,pd.ProductDeptCode,pg.ProductGroupCode, pd.ProductDeptName,pg.ProductGroupName,SUM(IF((ph.CommissionPrice+ph.CommissionPriceVAT) is NULL,0,ph.CommissionPrice+ph.CommissionPriceVAT)) AS AvgPackageCost, SUM(IF(pt.NotInRevenue = 1,c.SalePrice, 0)) AS PackageSalePrice,SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceCharge/bb.TotalSaleBeforeVAT)) AS ServiceCharge,SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceChargeVAT/bb.TotalSaleBeforeVAT)) AS ServiceChargeVAT,SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceChargeVAT/bb.TotalSaleBeforeVAT)) AS ServiceChargeVAT,SUM(b.Amount) AS Amount,SUM(b.Amount*std.TotalProductCost) AS ProductCost,SUM(c.TotalPrice) AS TotalPrice,SUM(c.TotalRetailPrice) AS TotalRetailPrice,SUM(f.TotalProductSale) AS TotalProductSale, SUM(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)) AS TransactionIncludeVAT,  SUM(IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)))) AS SalePriceBeforeVAT, SUM(IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale),0))) AS ProductVAT, SUM(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale) AS CompensateOtherDiscount, SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount, SUM(IF(b.VATType=2,Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale,0)) AS ProductExcludeVAT ,IF(b.VATType = -1,( SUM(c.TotalRetailPrice) - (SUM(c.TotalRetailPrice)-SUM(c.TotalPrice)) - SUM(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale) -  SUM(c.MemberDiscount) - SUM(c.StaffDiscount) - SUM(c.CouponDiscount) - SUM(c.VoucherDiscount) - SUM(c.OtherPercentDiscount) -  SUM(c.EachProductOtherDiscount) - SUM(c.PricePromotionDiscount) )*100/(100+a.VATPercent)  ,( SUM(c.TotalRetailPrice) - (SUM(c.TotalRetailPrice)-SUM(c.TotalPrice)) - SUM(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale) -  SUM(c.MemberDiscount) - SUM(c.StaffDiscount) - SUM(c.CouponDiscount) - SUM(c.VoucherDiscount) - SUM(c.OtherPercentDiscount) -  SUM(c.EachProductOtherDiscount) - SUM(c.PricePromotionDiscount) )  ) AS TotalPriceBeforeVAT FROM ordertransaction" + CopySaleTableExtention + " a inner join orderdetail" + CopySaleTableExtention + " b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID inner join orderdiscountdetail" + CopySaleTableExtention + " c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID inner join DummySaleReport f ON a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType inner join DummySaleBeforeVAT aa ON a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND b.OrderDetailID=aa.OrderDetailID left outer join dummyservicecharge bb ON a.TransactionID=bb.TransactionID AND a.ComputerID=bb.ComputerID   left outer join Products p ON b.ProductID=p.ProductID left outer join DummyProducts_StdCost_Qi std ON b.ProductID=std.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID left outer join PackageHistory ph ON b.TransactionID=ph.TransactionID AND b.ComputerID=ph.ComputerID AND b.OrderDetailID=ph.OrderDetailID left outer join ProductType pt ON b.ProductSetType=pt.ProductTypeID WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,-6) AND b.OrderStatusID IN (1,5,9) AND a.TransactionStatusID=2 " + WhereStr + "  GROUP BY p.ProductDeptID,pd.ProductGroupID, pd.ProductDeptName,pg.ProductGroupName,pd.ProductDeptCode,pg.ProductGroupCode ORDER BY pd.ProductGroupID,p.ProductDeptID"


        Dim CashVATStr As String
        CashVATStr = "select b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from ordertransaction" + CopySaleTableExtention + " a, paydetail" + CopySaleTableExtention + " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 " + WhereStr + " group by b.PayTypeID,c.PayType,IsSale, IsVAT order by b.PayTypeID,c.PayType,IsSale DESC"

        ' The grouped query runs while every working table still exists; the drops come only after
        ' it.
        resultDT = objDB.List(SqlStr, objCnn)

        ' Each working table is dropped by name so the next call starts from a clean state.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyServiceCharge", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleBeforeVAT", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyNoVAT", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts1_Costing_Qi", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts_Costing_Qi", objCnn)
        objDB.sqlExecute("Drop Table If Exists " + StdCostTable, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts_StdCost_Qi", objCnn)

        ' Besides the returned table and PayByCreditMoney, callers get nothing back: outputString
        ' and grandTotal are reset to empty and zero.
        outputString = ""
        grandTotal = 0
        SaleCostReportByDept = resultDT

    End Function

End Class
