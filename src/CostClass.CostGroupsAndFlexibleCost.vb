Imports POSMySQL.GlobalFunctions
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports System
Imports System.Math
Imports System.Data
Imports System.Globalization.DateTimeFormatInfo
Imports System.Globalization.CultureInfo
Imports System.Collections.Specialized.NameValueCollection
Partial Public Class CostClass

    ''' <summary>
    ''' Inserts a material cost group when MaterialCostGroupID is -1, and otherwise updates that
    ''' ID's dates, staff and update time. StartDate, EndDate and the current time go into the SQL
    ''' unquoted, so they must already be SQL date expressions, like the example's { d '...' }
    ''' literals. If either date is blank after trimming, nothing is written, yet "Success" is still
    ''' returned, as it is on every path that does not throw.
    ''' </summary>
    Function AddUpdateCostGroup(ByVal MaterialCostGroupID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal StaffID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim GetRes As String = ""
        Dim dt As DataTable
        Dim CurMaterialCostGroupID As Integer
        Dim CurrDate As String
        CurrDate = DateTimeUtil.CurrentDateTime
        If (Trim(StartDate) <> "") And (Trim(EndDate) <> "") Then
            If (MaterialCostGroupID = -1) Then
                ' The new ID is one past the largest existing ID, so a maximum of 7 gives 8. On an
                ' empty table MAX returns NULL, IsNumeric fails, and the first group gets ID 1.
                dt = objDB.List("select Max(MaterialCostGroupID) AS MaxID from MaterialCostGroup", objCnn)
                If IsNumeric(dt.Rows(0).Item("MaxID")) Then
                    CurMaterialCostGroupID = dt.Rows(0).Item("MaxID") + 1
                Else
                    CurMaterialCostGroupID = 1
                End If

                objDB.sqlExecute("insert into MaterialCostGroup (MaterialCostGroupID,StartDate,EndDate,InsertStaffID,UpdateStaffID,InsertDate,UpdateDate) values (" & CurMaterialCostGroupID.ToString & "," & StartDate & "," & EndDate & "," & StaffID.ToString & "," & StaffID.ToString & "," & CurrDate & "," & CurrDate & ")", objCnn)
            Else
                objDB.sqlExecute("update MaterialCostGroup set StartDate=" & StartDate & ",EndDate=" & EndDate & ",UpdateStaffID=" & StaffID.ToString & ",UpdateDate=" & CurrDate & " where MaterialCostGroupID=" & MaterialCostGroupID.ToString, objCnn)
            End If
        End If
        Return "Success"
    End Function

    ''' <summary>
    ''' Does the same insert-or-update as the overload above, and also writes CostGroupName. Single
    ''' quotes in the name are doubled before it is quoted, so a name of Chef's special is stored as
    ''' typed.
    ''' </summary>
    Function AddUpdateCostGroup(ByVal GroupName As String, ByVal MaterialCostGroupID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal StaffID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim GetRes As String = ""
        Dim dt As DataTable
        Dim CurMaterialCostGroupID As Integer
        Dim CurrDate As String
        CurrDate = DateTimeUtil.CurrentDateTime
        If (Trim(StartDate) <> "") And (Trim(EndDate) <> "") Then
            If (MaterialCostGroupID = -1) Then
                dt = objDB.List("select Max(MaterialCostGroupID) AS MaxID from MaterialCostGroup", objCnn)
                If IsNumeric(dt.Rows(0).Item("MaxID")) Then
                    CurMaterialCostGroupID = dt.Rows(0).Item("MaxID") + 1
                Else
                    CurMaterialCostGroupID = 1
                End If

                objDB.sqlExecute("insert into MaterialCostGroup (MaterialCostGroupID,CostGroupName,StartDate,EndDate,InsertStaffID,UpdateStaffID,InsertDate,UpdateDate) values (" & CurMaterialCostGroupID.ToString & ",'" & Replace(GroupName, "'", "''") & "'," & StartDate & "," & EndDate & "," & StaffID.ToString & "," & StaffID.ToString & "," & CurrDate & "," & CurrDate & ")", objCnn)
            Else
                ' On update the name is overwritten along with the dates, so callers must pass the
                ' current name to keep it.
                objDB.sqlExecute("update MaterialCostGroup set StartDate=" & StartDate & ",EndDate=" & EndDate & ",UpdateStaffID=" & StaffID.ToString & ",UpdateDate=" & CurrDate & ",CostGroupName='" & Replace(GroupName, "'", "''") & "' where MaterialCostGroupID=" & MaterialCostGroupID.ToString, objCnn)
            End If
        End If
        Return "Success"
    End Function

    ''' <summary>
    ''' Inserts or updates a product cost group under the same rules as AddUpdateCostGroup. An ID of
    ''' -1 inserts with the next ID after the current maximum, or 1 when the table is empty; any
    ''' other ID is updated. Blank dates skip the write but still return "Success". The dates and
    ''' current time go into the SQL unquoted, and only the name is quoted, with its single quotes
    ''' doubled.
    ''' </summary>
    Function AddUpdateProductCostGroup(ByVal groupName As String, ByVal productCostGroupID As Integer, ByVal startDate As String, ByVal endDate As String, ByVal staffID As Integer, _
                                       ByVal objCnn As MySqlConnection) As String
        Dim curProductCostGroupID As Integer
        Dim sSql As String
        Dim CurrDate As String = DateTimeUtil.CurrentDateTime()
        Dim dt As DataTable
        If Trim(startDate) <> "" And Trim(endDate) <> "" Then
            If productCostGroupID = -1 Then
                dt = objDB.List("select Max(ProductCostGroupID) AS MaxID from ProductCostGroup", objCnn)
                If IsNumeric(dt.Rows(0).Item("MaxID")) Then
                    curProductCostGroupID = dt.Rows(0).Item("MaxID") + 1
                Else
                    curProductCostGroupID = 1
                End If
                sSql = "INSERT INTO ProductCostGroup(ProductCostGroupID, CostGroupName, StartDate, EndDate, InsertStaffID, UpdateStaffID, InsertDate, UpdateDate) " & _
                       "VALUES(" & curProductCostGroupID & ", '" & Replace(groupName, "'", "''") & "', " & startDate & ", " & endDate & ", " & staffID & ", " & staffID & ", " & CurrDate & ", " & CurrDate & ") "
                objDB.sqlExecute(sSql, objCnn)
            Else
                sSql = "Update ProductCostGroup set StartDate = " & startDate & ", EndDate = " & endDate & ", UpdateStaffID = " & staffID & ", " & _
                       "UpdateDate = " & CurrDate & ", CostGroupName = '" & Replace(groupName, "'", "''") & "' " & _
                       " Where  ProductCostGroupID = " & productCostGroupID
                objDB.sqlExecute(sSql, objCnn)
            End If
        End If
        Return "Success"
    End Function

    ''' <summary>
    ''' Reads the ProgramPropertyValue row keyed by program type 2, property 4 and key 1, and
    ''' returns its PropertyValue. If there is no such row, or more than one, it returns -2. With
    ''' the example's seeded row of -1, it returns -1.
    ''' </summary>
    Function ChkCostingType(ByVal objCnn As MySqlConnection) As Integer
        Dim retv As Integer
        Dim dtProperty As DataTable
        Const ProgramTypeID As Integer = 2
        Const PropertyID As Integer = 4
        Const KeyID As Integer = 1
        retv = -2
        dtProperty = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=" & ProgramTypeID & " AND PropertyID=" & PropertyID & " AND KeyID=" & KeyID, objCnn)
        If dtProperty.Rows.Count = 1 Then
            retv = dtProperty.Rows(0).Item("PropertyValue")
        End If
        Return retv
    End Function

    ''' <summary>
    ''' Calls the overload below with expandAllReceipt set to True, so rows come back per order line
    ''' rather than summed.
    ''' </summary>
    Function FlexibleProductStdCost(ByVal ProductID As Integer, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySqlConnection) As DataTable
        Return FlexibleProductStdCost(ProductID, ShopID, SelMonth, SelYear, StartDate, EndDate, True, objCnn)
    End Function

    ''' <summary>
    ''' Lists the materials used by one product sold at one shop from StartDate (inclusive) to
    ''' EndDate (exclusive), joined with the material standard costs for SelMonth and SelYear. Order
    ''' lines go into the tmpOrder scratch table and have their sale modes corrected. tmpProduct
    ''' then expands them into recipe materials, and MaterialStdCost supplies the costs. The dates
    ''' are placed into the SQL as given, so they must be SQL date expressions. expandAllReceipt
    ''' chooses between one row per order line and material, or one row per product, sub-product and
    ''' material with quantities summed.
    ''' </summary>
    Function FlexibleProductStdCost(ByVal ProductID As Integer, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal expandAllReceipt As Boolean, ByVal objCnn As MySqlConnection) As DataTable
        Dim UniqueID As String
        Dim dt As DataTable
        Dim sSql As String
        Dim tmpOrder As String
        Dim tmpProduct As String
        Dim tmpMaterialStdCost As String

        ' The suffix is the current time's parts joined without padding, and every scratch table
        ' made by this call shares it. Each table is dropped before it is created, so a leftover
        ' table with the same name cannot add rows.
        UniqueID = Now.Year.ToString & Now.Month.ToString & Now.Day.ToString & Now.Hour.ToString & Now.Minute.ToString & Now.Second.ToString & Now.Millisecond.ToString
        sSql = ""
        tmpOrder = "DummyFlexibleOrder_" & UniqueID
        tmpProduct = "DummyFlexibleProduct_" & UniqueID
        objDB.sqlExecute("DROP TABLE IF EXISTS " & tmpOrder, objCnn)
        ' Each row pairs one order line with one product it consumes. SubProductID is a set member
        ' for set lines, or the product itself for a product sold alone. All three inserts below
        ' use the same filters: this shop and product, the half-open date range, transaction
        ' status 2, order status 1 or 5 on every line involved, and a receipt ID above 0.
        objDB.sqlExecute("create table if not exists " & tmpOrder & " (TransactionID int, ComputerID int, OrderDetailID int, SaleDate datetime, ProductID int, Amount decimal(18,4), SubProductID int, SubAmount decimal(18,4), ProductSet tinyint, SaleMode tinyint)", objCnn)

        'SPA Set
        'Case Sold in Sale Gift Voucher
        sSql = "Insert INTO " & tmpOrder & _
                       "(TransactionID, ComputerID, OrderDetailID, SaleDate, ProductID, Amount, SubProductID, SubAmount, ProductSet, SaleMode)" & _
                       " select ot.TransactionID, ot.ComputerID, od.OrderDetailID, ot.SaleDate, od.ProductID, od.Amount, od2.ProductID, od2.Amount, od.ProductSetType, od.SaleMode " & _
                       "From OrderTransaction ot, OrderDetail od, OrderSpaProductSetLinkDetail os, OrderDetail od2 " & _
                       " Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID" & _
                       " AND od.TransactionID = os.TransactionID AND  od.ComputerID = os.ComputerID" & _
                       " AND od.OrderDetailID = os.OrderLinkID" & _
                       " AND os.TransactionID = od2.TransactionID AND  os.ComputerID = od2.ComputerID" & _
                       " AND os.OrderDetailID = od2.OrderDetailID" & _
                       " AND  ot.ShopID = " & ShopID & " AND od.ProductID=" & ProductID & " AND ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND  ot.TransactionStatusID = 2" & _
                       " AND od.OrderStatusID IN (1,5) AND od2.OrderStatusID IN (1,5) AND ot.ReceiptID > 0 "
        ' Covers set lines linked through OrderSpaProductSetLinkDetail. Here od is the set line
        ' and od2 is each linked member line, whose product and amount become SubProductID and
        ' SubAmount.
        objDB.sqlExecute(sSql, objCnn)


        'PDS
        'Set Case Not Sold in Sale Gift Voucher (Only Sold As a Set which posted to a receipt directly by PDS, and not come from Sale Gift Voucher)
        sSql = "Insert INTO " & tmpOrder & _
                                    "(TransactionID, ComputerID, OrderDetailID, SaleDate, ProductID, Amount, SubProductID, SubAmount, ProductSet, SaleMode)" & _
                                    " select ot.TransactionID, ot.ComputerID, od.OrderDetailID, ot.SaleDate, od.ProductID, od.Amount, od2.ProductID, od2.Amount, od.ProductSetType, od.SaleMode " & _
                                    "From OrderTransaction ot, OrderDetail od, OrderProductLinkDetail os, OrderDetail od2 " & _
                                    " Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID" & _
                                    " AND od.TransactionID = os.TransactionID AND  od.ComputerID = os.ComputerID" & _
                                    " AND od.OrderDetailID = os.OrderLinkID" & _
                                    " AND os.TransactionID = od2.TransactionID AND  os.ComputerID = od2.ComputerID" & _
                                    " AND os.OrderDetailID = od2.OrderDetailID" & _
                                    " AND  ot.ShopID = " & ShopID & " AND od.ProductID=" & ProductID & " AND ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND  ot.TransactionStatusID = 2" & _
                                    " AND od.OrderStatusID IN (1,5) AND od2.OrderStatusID IN (1,5) AND ot.ReceiptID > 0 "
        ' Does the same pairing for sets linked through OrderProductLinkDetail.
        objDB.sqlExecute(sSql, objCnn)
        ' Adds lines of the product itself, kept only when it has an open component group (EndDate
        ' null) with sale mode 1 and set group -1. The product is its own SubProductID, so later
        ' joins can tell these rows from set members by ProductID = SubProductID.
        sSql = "Insert INTO " & tmpOrder & _
                      "(TransactionID, ComputerID, OrderDetailID, SaleDate, ProductID, Amount, SubProductID, SubAmount, ProductSet, SaleMode)" & _
                      " select ot.TransactionID, ot.ComputerID, od.OrderDetailID, ot.SaleDate, od.ProductID, od.Amount, od.ProductID, od.Amount, od.ProductSetType, od.SaleMode " & _
                      "From OrderTransaction ot, OrderDetail od, PComponentGroup pg " & _
                      " Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID" & _
                      " AND od.ProductID = pg.ProductID AND  pg.EndDate IS NULL" & _
                      " AND pg.SaleMode = 1 AND pg.SetGroupNo = -1" & _
                      " AND  ot.ShopID = " & ShopID & " AND od.ProductID=" & ProductID & " AND ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND  ot.TransactionStatusID = 2" & _
                      " AND od.OrderStatusID IN (1,5) AND ot.ReceiptID > 0 "
        objDB.sqlExecute(sSql, objCnn)

        ' For set members, a row whose sale mode has no component row in the member's open
        ' component groups falls back to sale mode 1, so the recipe join below still finds
        ' materials. For example, a member sold in mode 3 whose recipe exists only for mode 1 is
        ' changed to 1. Rows already in mode 1 are left alone.
        sSql = "Update " & tmpOrder & " od LEFT OUTER JOIN PComponentGroup pg " & _
               " ON od.SubProductID = pg.ProductID AND pg.SaleMode = 1 AND pg.EndDate Is NULL AND pg.SetgroupNo <> -1 " & _
               " LEFT OUTER JOIN ProductComponent pc ON pc.ProductID = pg.ProductID AND pc.SaleMode = od.SaleMode AND pc.PGroupID = pg.PGroupID " & _
               "Set od.SaleMode = 1 Where pc.PGroupID IS NULL AND od.SaleMode <> 1 AND od.ProductID <> od.SubProductID "
        objDB.sqlExecute(sSql, objCnn)
        ' Applies the same fallback to products sold alone, looked up in their set-group -1
        ' component group. Both updates must run before tmpProduct is filled, because that join
        ' matches pc.SaleMode against od.SaleMode.
        sSql = "Update " & tmpOrder & " od LEFT OUTER JOIN PComponentGroup pg " & _
                " ON od.ProductID = pg.ProductID AND pg.SaleMode = 1 AND pg.EndDate Is NULL AND pg.SetGroupNo = -1 " & _
                " LEFT OUTER JOIN ProductComponent pc ON pc.ProductID = pg.ProductID AND pc.SaleMode = od.SaleMode AND pc.PGroupID = pg.PGroupID " & _
                "Set od.SaleMode = 1 Where pc.PGroupID IS NULL AND od.SaleMode <> 1 AND od.SubProductID = od.ProductID "
        objDB.sqlExecute(sSql, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS " & tmpProduct, objCnn)
        ' Both branches use only inner joins, so an order row with no matching recipe, product,
        ' unit or undeleted material produces no output. The last join condition picks the recipe
        ' source: a product sold alone uses its own set-group -1 group, and a set member uses its
        ' own product's groups.
        If expandAllReceipt Then
            objDB.sqlExecute("create table if not exists " & tmpProduct & " (ShopID int, SaleDate datetime, " &
                             "TransactionID int, ComputerID int, OrderDetailID int, ReceiptID int, ReceiptMonth tinyint, ReceiptYear smallint, DocType int, " &
                             "DocumentTypeHeader varchar(20), ProductID int, ProductCode varchar(20), ProductName varchar(100), " &
                             "SubProductID int, SubProductCode varchar(20), SubProductName varchar(100), SubAmount decimal(18,4), ProductSet tinyint, " &
                             "MaterialID int, MaterialCode varchar(20), MaterialName varchar(100), MaterialAmount decimal(18,4), " &
                             "UnitSmallID int, UnitSmallName varchar(100))", objCnn)

            ' Repeats each order line once per recipe material, carrying the recipe's
            ' MaterialAmount next to the line's SubAmount. The DocumentType join on language 1 and
            ' the closing computer also drops lines whose document type has no such row.
            sSql = "Insert INTO " & tmpProduct & "(ShopID, SaleDate, TransactionID, ComputerID, OrderDetailID, " &
                   "ReceiptID, ReceiptMonth, ReceiptYear, " &
                   " DocType, DocumentTypeHeader, ProductID, ProductCode, ProductName, " &
                   "SubProductID, SubProductCode, SubProductName, SubAmount, ProductSet, " &
                   " MaterialID, MaterialCode, MaterialName, MaterialAmount, UnitSmallID, UnitSmallName)" &
                   " Select ot.ShopID, ot.SaleDate, od.TransactionID, od.ComputerID, od.OrderDetailID, " &
                   "ot.ReceiptID, ot.ReceiptMonth, ot.ReceiptYear, " &
                   " ot.DocType, dt.DocumentTypeHeader, p.ProductID, p.ProductCode, p.ProductName, " &
                   "p2.ProductID, p2.ProductCode, p2.ProductName, od.SubAmount, " &
                   " od.ProductSet, m.MaterialID, m.MaterialCode, m.MaterialName, pc.MaterialAmount, us.UnitSmallID, us.UnitSmallName " &
                   " From OrderTransaction ot, " & tmpOrder & " od, PComponentGroup pg, productcomponent pc, Products p, Products p2, " &
                   " Materials m, UnitSmall us, DocumentType dt " &
                   " where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID" &
                   " AND od.ProductID = p.ProductID" &
                   " AND od.SubProductID = p2.ProductID" &
                   " AND  pg.SaleMode = 1 AND pg.EndDate IS NULL AND pg.PGroupID = pc.PGroupID AND pg.ProductID = pc.ProductID AND " &
                   " pc.SaleMode = od.SaleMode AND pc.MaterialID = m.MaterialID AND m.Deleted = 0 AND m.UnitSmallID = us.UnitSmallID" &
                   " AND dt.LangID = 1 AND  dt.ComputerID = ot.CloseComputerID AND dt.DocumentTypeID = ot.DocType AND " &
                   " ((pg.SetGroupNo = -1 AND od.ProductID = od.SubProductID " &
                   "AND pg.ProductID = od.SubProductID) OR (od.ProductID <> od.SubProductID AND pg.ProductID = od.SubProductID)) "
            objDB.sqlExecute(sSql, objCnn)
        Else
            objDB.sqlExecute("create table if not exists " & tmpProduct & " (ShopID int, ProductID int, ProductCode varchar(20), ProductName varchar(100), " &
                             "SubProductID int, SubProductCode varchar(20), SubProductName varchar(100), SubAmount decimal(18,4), ProductSet tinyint, " &
                             "MaterialID int, MaterialCode varchar(20), MaterialName varchar(100), MaterialAmount decimal(18,4), " &
                             "UnitSmallID int, UnitSmallName varchar(100))", objCnn)

            ' Sums lines per shop, product, sub-product, ProductSet and material, so two lines of
            ' 2 and 3 units give one row with SubAmount 5. MaterialAmount is a grouping column, so
            ' it stays the per-unit recipe amount.
            sSql = "Insert INTO " & tmpProduct & "(ShopID, ProductID, ProductCode, ProductName, " &
                   "SubProductID, SubProductCode, SubProductName, SubAmount, ProductSet, " &
                   " MaterialID, MaterialCode, MaterialName, MaterialAmount, UnitSmallID, UnitSmallName)" &
                   " Select ot.ShopID, p.ProductID, p.ProductCode, p.ProductName, " &
                   "p2.ProductID, p2.ProductCode, p2.ProductName, Sum(od.SubAmount), " &
                   " od.ProductSet, m.MaterialID, m.MaterialCode, m.MaterialName, pc.MaterialAmount, us.UnitSmallID, us.UnitSmallName " &
                   " From OrderTransaction ot, " & tmpOrder & " od, PComponentGroup pg, productcomponent pc, Products p, Products p2, " &
                   " Materials m, UnitSmall us " &
                   " where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID" &
                   " AND od.ProductID = p.ProductID" &
                   " AND od.SubProductID = p2.ProductID" &
                   " AND  pg.SaleMode = 1 AND pg.EndDate IS NULL AND pg.PGroupID = pc.PGroupID AND pg.ProductID = pc.ProductID AND " &
                   " pc.SaleMode = od.SaleMode AND pc.MaterialID = m.MaterialID AND m.Deleted = 0 AND m.UnitSmallID = us.UnitSmallID" &
                   " AND " &
                   " ((pg.SetGroupNo = -1 AND od.ProductID = od.SubProductID " &
                   "AND pg.ProductID = od.SubProductID) OR (od.ProductID <> od.SubProductID AND pg.ProductID = od.SubProductID))" &
                   " Group By ot.ShopID, p.ProductID, p.ProductCode, p.ProductName, p2.ProductID, p2.ProductCode, p2.ProductName, " &
                   " od.ProductSet, m.MaterialID, m.MaterialCode, m.MaterialName, pc.MaterialAmount, us.UnitSmallID, us.UnitSmallName "
            objDB.sqlExecute(sSql, objCnn)
        End If

        tmpMaterialStdCost = "StdCost" & UniqueID
        ' The join below needs MaterialStdCost to leave a table under this name with a MaterialID
        ' column, holding costs for the given month, year and shop. That table is dropped along
        ' with the other scratch tables.
        MaterialStdCost(tmpMaterialStdCost, SelMonth, SelYear, ShopID, objCnn)

        If expandAllReceipt Then
            ' The left join keeps materials that have no standard cost row, and their cost columns
            ' come back null.
            sSql = "select * from " & tmpProduct & " a left outer join " & tmpMaterialStdCost & " b ON a.MaterialID=b.MaterialID order by SaleDate,ReceiptYear,ReceiptMonth,ReceiptID,TransactionID,ComputerID,OrderDetailID,ProductID,SubProductCode,MaterialCode"
        Else
            sSql = "select * from " & tmpProduct & " a left outer join " & tmpMaterialStdCost & " b ON a.MaterialID=b.MaterialID order by ProductID,SubProductCode,MaterialCode"
        End If
        ' The rows are read into the DataTable before the scratch tables are dropped. If any
        ' earlier statement throws, the drops are never reached and this call's tables stay
        ' behind.
        dt = objDB.List(sSql, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS " & tmpProduct, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS " & tmpOrder, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS " & tmpMaterialStdCost, objCnn)

        Return dt
    End Function

    ''' <summary>
    ''' Returns the ID of the product cost group linked to the shop whose StartDate is on or before
    ''' the first day of the selected month and whose EndDate is after it. When several groups
    ''' match, the earliest StartDate wins, and 0 means none matched. With the example data, the
    ''' selected December falls inside the seeded December group, so the result is 1.
    ''' </summary>
    Private Function GetProductCostGroupID(ByVal shopID As Integer, ByVal selMonth As Integer, ByVal selYear As Integer, ByVal objCnn As MySqlConnection) As Integer
        'get the current costGroupID
        Dim sSql As String
        Dim dtCostGroupID As DataTable
        ' New DateTime throws for a month outside 1 to 12, so selMonth must be valid.
        Dim startDate As DateTime = New DateTime(selYear, selMonth, 1)
        Dim productCostGroupID As Integer
        Dim strStartDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(startDate)
        ' ProductLevelID is compared with shopID, so a shop is linked through its product level
        ' ID, as the example links level 2.
        sSql = "select pc.* from ProductCostGroup pc, ProductCostGroupLinkShop ps " & _
               "Where pc.ProductCostGroupID = ps.ProductCostGroupID AND ps.ProductLevelID = " & shopID & " AND " & _
               " pc.StartDate <= " & strStartDate & " AND pc.EndDate > " & strStartDate & _
               " Order by StartDate "
        dtCostGroupID = objDB.List(sSql, objCnn)
        If dtCostGroupID.Rows.Count = 0 Then
            productCostGroupID = 0
        Else
            productCostGroupID = dtCostGroupID.Rows(0).Item("ProductCostGroupID")
        End If

        Return productCostGroupID
    End Function


End Class
