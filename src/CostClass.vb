' Builds per-material and per-product cost data in MySQL for back-office use. MaterialStdCost
' reads a program property and the level rows from GetProductLevel to choose a costing mode. It
' then rebuilds a caller-named table of per-material totals and unit prices, staging rows in
' TableName_Begin, _Rec and _Stock tables that it drops again. MaterialStdCost_Old follows the
' same staging path using only the level's cost type. The product cost lookups build filter
' clauses from their arguments, check caller sort text with IsOrderByList, and either query
' directly or stage rows in DummyProductCost tables dropped before returning. Queries run through
' the shared CDBUtil instance on the connection each caller passes in.
Imports System.Data.Odbc
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions
Imports MySql.Data.MySqlClient
Imports BackOfficeClass.Configuration
Imports POSDBSQLFront.POSUtilSQL

Partial Public Class CostClass
    'Class Object
    Private objDB As New POSMySQL.POSControl.CDBUtil
    ''' <summary>
    ''' Only feeds the timestamp appended to DebugStr in SetProductCost.
    ''' </summary>
    Private DateTimeUtil As New POSMySQL.GlobalFunctions.MyDateTime
    ''' <summary>
    ''' Used to test whether MaterialCostGroupLinkInventory exists before the FIFO path queries it.
    ''' </summary>
    Private getProp As New BackOfficeClass.Configuration.CPreferences

    ''' <summary>
    ''' Lists the product levels a staff role may use. Role 1 skips the access tables and sees every
    ''' matching non-deleted level with ID above 1; other roles get only levels joined to their
    ''' role. A ProductLevelID of -99 asks for inventory levels (IsInv=1, checked against
    ''' StaffRoleAccessInventory). Any other value, including a real level ID, returns shop levels
    ''' (IsShop=1, checked against StaffAccess) rather than one level.
    ''' </summary>
    Public Function GetProductLevelAccess(ByVal ProductLevelID As Integer, ByVal StaffRoleID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim SQL As String
        If StaffRoleID = 1 Then
            If ProductLevelID = -99 Then
                SQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsInv=1 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelName"
            Else
                SQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelName"
            End If
        Else
            If ProductLevelID = -99 Then
                ' The comma join with the ID equality in WHERE acts as an inner join, so a level
                ' with no access row for this role is left out.
                SQL = "SELECT * FROM ProductLevel a, StaffRoleAccessInventory b WHERE a.ProductLevelID=b.ProductLevelID AND a.Deleted=0 AND a.IsInv=1 AND a.ProductLevelID > 1 AND b.StaffRoleID=" & StaffRoleID.ToString & " ORDER BY ProductLevelOrder,ProductLevelName"
            Else
                SQL = "SELECT * FROM ProductLevel a, StaffAccess b WHERE a.ProductLevelID=b.ProductLevelID AND a.Deleted=0 AND a.IsShop=1 AND a.ProductLevelID > 1 AND b.StaffRoleID=" & StaffRoleID.ToString & " ORDER BY ProductLevelOrder,ProductLevelName"
            End If
        End If

        Return objDB.List(SQL, objCnn)
    End Function

    ''' <summary>
    ''' Rebuilds the table named TableName with one row per material for SelMonth/SelYear, in the
    ''' fixed column order MaterialID, TotalPrice, TotalAmount, BeginningPricePerUnit,
    ''' BeginningAmount, PricePerUnit, RecTotalPrice, RecTotalAmount. calculatePropertyValue picks
    ''' the mode: -2 copies prices from the cost groups in force, -1 leaves the table empty, and any
    ''' other value sums approved stock documents for the month.
    ''' </summary>
    Public Function MaterialStdCost(ByVal TableName As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim shopCostType As Integer
        Dim i As Integer
        Dim productLevelDT As New DataTable
        productLevelDT = GetProductLevel(ShopID, objCnn)
        ' ShopID 0 makes GetProductLevel return every non-deleted level with ID above 1, and the
        ' first in ProductLevelOrder becomes the shop for the filters below. productLevelDT still
        ' holds the whole list, so the cost type read later comes from that first level.
        If ShopID = 0 And productLevelDT.Rows.Count <> 0 Then
            ShopID = productLevelDT.Rows(0).Item("ProductLevelID")
        End If
        shopCostType = 0
        Dim calculateDT As DataTable
        ' Stays -2 (FIFO) when there is no property row at ProgramTypeID 2, PropertyID 4, KeyID 1.
        Dim calculatePropertyValue As Integer = -2
        '-1 = Stnadrd Profit/Loss
        '-2 = FIFO
        calculateDT = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=4 AND KeyID=1", objCnn)
        If calculateDT.Rows.Count > 0 Then
            ' A stored 0 defers to the level's own CalculateCostType, while any other stored value
            ' applies to every shop. With no level row found, ShopID itself becomes the cost type,
            ' so the document branch then filters stock by that level.
            If calculateDT.Rows(0).Item("PropertyValue") = 0 Then
                If productLevelDT.Rows.Count > 0 Then
                    shopCostType = productLevelDT.Rows(0).Item("CalculateCostType")
                Else
                    shopCostType = ShopID
                End If
            Else
                shopCostType = calculateDT.Rows(0).Item("PropertyValue")
            End If
            ' A positive value here also serves as the product level ID filtering the stock totals
            ' in the last branch.
            calculatePropertyValue = shopCostType
        End If

        Dim beginDate, endDate As String
        Dim beginSelMonth, beginSelYear As Integer

        ' Both bounds are ODBC date escapes for the first day of a month: endDate for the selected
        ' month and beginDate for the month before it. SelMonth 1 of year Y gives month 12 of year
        ' Y-1; SelMonth 5 gives month 4 of the same year.
        endDate = "{ d '" & SelYear.ToString & "-" & SelMonth.ToString & "-1' }"
        If SelMonth = 1 Then
            beginSelMonth = 12
            beginSelYear = SelYear - 1
        Else
            beginSelMonth = SelMonth - 1
            beginSelYear = SelYear
        End If
        beginDate = "{ d '" & beginSelYear.ToString & "-" & beginSelMonth.ToString & "-1' }"

        Dim SQL, SQLLog As String

        SQLLog = ""
        If calculatePropertyValue = -2 Then ''FIFO
            '' get inventory groups 
            Dim calculateCostGroupDT As DataTable
            Dim linkTableExists As Boolean
            ' When the link table is missing, the result of a WHERE 0=1 query has no rows, which
            ' sends control to the unlinked branch.
            linkTableExists = getProp.CheckTableExist("MaterialCostGroupLinkInventory", objCnn)
            If linkTableExists = True Then
                calculateCostGroupDT = objDB.List("select * from MaterialCostGroupLinkInventory", objCnn)
            Else
                calculateCostGroupDT = objDB.List("select * from Property where 0=1", objCnn)
            End If

            Dim BeginSQL, EndSQL As String

            Dim EndMaterialCostGroupDT As DataTable
            Dim BeginMaterialCostGroupDT As DataTable
            ' Groups are chosen without regard to shop only when no link rows exist at all. Once
            ' any link row exists, only groups linked to ShopID as InventoryID count, so an
            ' unlinked shop finds none. A group is in force on a date when StartDate <= date <
            ' EndDate.
            If calculateCostGroupDT.Rows.Count = 0 Then
                EndSQL = "select * from MaterialCostGroup where StartDate <= " & endDate & " AND EndDate > " & endDate & " order by StartDate"

                SQLLog = SQLLog & "<br>" & EndSQL
                EndMaterialCostGroupDT = objDB.List(EndSQL, objCnn)

                BeginSQL = "select * from MaterialCostGroup where StartDate <= " & beginDate & " AND EndDate > " & beginDate & " order by StartDate"

                SQLLog = SQLLog & "<br>" & BeginSQL
                BeginMaterialCostGroupDT = objDB.List(BeginSQL, objCnn)
            Else
                EndSQL = "select a.* from MaterialCostGroup a, MaterialCostGroupLinkInventory b where a.MaterialCostGroupID=b.MaterialCostGroupID AND b.InventoryID=" & ShopID.ToString & " AND StartDate <= " & endDate & " AND EndDate > " & endDate & " order by StartDate"
                SQLLog = SQLLog & "<br>" & EndSQL
                EndMaterialCostGroupDT = objDB.List(EndSQL, objCnn)

                BeginSQL = "select a.* from MaterialCostGroup a, MaterialCostGroupLinkInventory b where a.MaterialCostGroupID=b.MaterialCostGroupID AND b.InventoryID=" & ShopID.ToString & " AND StartDate <= " & beginDate & " AND EndDate > " & beginDate & " order by StartDate"
                SQLLog = SQLLog & "<br>" & BeginSQL
                BeginMaterialCostGroupDT = objDB.List(BeginSQL, objCnn)
            End If
            Dim EndMaterialCostGroupID, BeginMaterialCostGroupID As Integer
            EndMaterialCostGroupID = 0
            BeginMaterialCostGroupID = 0

            ' When several groups cover a date, the earliest StartDate wins; with none, the ID
            ' stays 0 and the joins below match no cost rows.
            If EndMaterialCostGroupDT.Rows.Count > 0 Then
                EndMaterialCostGroupID = EndMaterialCostGroupDT.Rows(0).Item("MaterialCostGroupID")
            End If

            If BeginMaterialCostGroupDT.Rows.Count > 0 Then
                BeginMaterialCostGroupID = BeginMaterialCostGroupDT.Rows(0).Item("MaterialCostGroupID")
            End If

            ' The result table is dropped and recreated on each call, so no rows carry over from
            ' an earlier run.
            objDB.sqlExecute("Drop Table If Exists " & TableName, objCnn)
            objDB.sqlExecute("create table if not exists " & TableName & " (MaterialID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), BeginningAmount decimal(18,4), PricePerUnit decimal(18,4), RecTotalPrice decimal(18,4), RecTotalAmount decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)
            '' recupdatetotalamount, recupdatetotalprice, InventoryTotalStock 
            SQL = " select a.MaterialID,IF(b.MaterialPrice is NULL,0,b.MaterialPrice) AS TotalPrice ,IF(b.UnitSmallRatio is NULL,1,b.UnitSmallRatio) AS TotalAmount,IF(c.MaterialPrice is NULL,0,c.MaterialPrice) AS BeginningPricePerUnit,IF(c.UnitSmallRatio is NULL,1,c.UnitSmallRatio) As BeginningAmount,IF(b.MaterialPrice is NULL,0,b.MaterialPrice)/IF(b.UnitSmallRatio is NULL,1,b.UnitSmallRatio) AS PricePerUnit,IF(b.MaterialPrice is NULL,0,b.MaterialPrice) AS RecTotalPrice,IF(b.UnitSmallRatio is NULL,1,b.UnitSmallRatio) AS RecTotalAmount from Materials a left outer join MaterialCostTable b ON a.MaterialID=b.MaterialID AND b.MaterialCostGroupID=" & EndMaterialCostGroupID.ToString & " left outer join MaterialCostTable c ON a.MaterialID=c.MaterialID AND c.MaterialCostGroupID=" & BeginMaterialCostGroupID.ToString
            objDB.sqlExecute("insert into " & TableName & SQL, objCnn)
            SQLLog = SQLLog & "<br>" & SQL

        Else
            ' In this mode the table is only recreated empty, so readers get no rows.
            If calculatePropertyValue = -1 Then ''Standard profit loss
                objDB.sqlExecute("Drop Table If Exists " & TableName, objCnn)
                objDB.sqlExecute("create table if not exists " & TableName & " (MaterialID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), BeginningAmount decimal(18,4), PricePerUnit decimal(18,4), RecTotalPrice decimal(18,4), RecTotalAmount decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)
            Else
                ' Approved type 10 documents of the month supply the beginning price per material
                ' for this shop; a material on several lines gets the average of their prices.
                SQL = "select b.ProductID AS MaterialID,AVG(b.ProductPricePerUnit) from document a, docdetail b, documenttype c where a.documentid=b.documentid and a.shopid=b.shopid and a.documenttypeid=c.documenttypeid and a.shopid=c.shopid and c.langid=1 and  a.documenttypeid=10 and a.documentstatus=2 and MONTH(a.documentdate) = " & SelMonth.ToString & " AND YEAR(a.documentdate) = " & SelYear.ToString & " and a.productlevelid=" & ShopID.ToString & " group by b.ProductID"
                objDB.sqlExecute("Drop Table If Exists " & TableName & "_Begin", objCnn)
                objDB.sqlExecute("create table if not exists " & TableName & "_Begin (MaterialID int, BeginningPricePerUnit decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)
                objDB.sqlExecute("insert into " & TableName & "_Begin " & SQL, objCnn)

                Dim BeginDT As DataTable
                BeginDT = objDB.List("select * from " & TableName & "_Begin", objCnn)
                Dim SQLSTR As New System.Text.StringBuilder
                Dim tmpId As String

                ' Collects the MaterialIDs already in _Begin as a comma list ending in 0. IDs 5
                ' and 7 give "5,7,0", and an empty _Begin still gives "0", which keeps the IN list
                ' valid SQL.
                For i = 0 To BeginDT.Rows.Count - 1
                    SQLSTR = SQLSTR.Append(BeginDT.Rows(i).Item("MaterialID").ToString & ",")
                Next
                SQLSTR = SQLSTR.Append("0")
                tmpId = SQLSTR.ToString
                If Trim(tmpId) = "" Then
                    tmpId = "0"
                End If
                SQL = " select b.MaterialID,a.BeginningPricePerUnit from " & TableName & "_Begin a left outer join Materials b ON a.MaterialID=b.MaterialID where b.MaterialID is not NULL AND b.MaterialID NOT IN (" & tmpId & ")"
                objDB.sqlExecute("insert into " & TableName & "_Begin " & SQL, objCnn)

                objDB.sqlExecute("Drop Table If Exists " & TableName & "_Rec", objCnn)
                objDB.sqlExecute("create table if not exists " & TableName & "_Rec (MaterialID int, RecTotalPrice decimal(18,4), RecTotalAmount decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)
                ' Receipts are approved (status 2) documents of types 2 and 39, flagged for
                ' standard profit/loss, in this month and level. Each line counts MovementInStock
                ' times net price and times small-unit amount, so a line with negative
                ' MovementInStock subtracts from both sums.
                SQL = " select b.ProductID as MaterialID, sum(c.MovementInStock*b.ProductNetPrice) as totalPrice, sum(c.MovementInStock*b.UnitSmallAmount) as totalAmount from document a, docdetail b, documenttype c where a.documentid=b.documentid and a.shopid=b.shopid and a.documenttypeid=c.documenttypeid and a.shopid=c.shopid and c.langid=1 and c.calculatestandardprofitloss=1 and a.documentstatus=2 and c.DocumentTypeID IN (2,39) and MONTH(a.documentdate) = " & SelMonth.ToString & " AND YEAR(a.documentdate) = " & SelYear.ToString & " and a.productlevelid=" & ShopID.ToString & " group by b.ProductID"
                objDB.sqlExecute("insert into " & TableName & "_Rec " & SQL, objCnn)

                ' Stock totals take every flagged document type, not only 2 and 39, and filter
                ' levels by shopCostType rather than ShopID. The left join to _Begin gives a
                ' beginning price of 0 to materials with no type 10 line.
                SQL = " select b.ProductID as MaterialID, sum(c.MovementInStock*b.ProductNetPrice) as totalPrice, sum(c.MovementInStock*b.UnitSmallAmount) as totalAmount,IF(d.BeginningPricePerUnit is NULL,0,d.BeginningPricePerUnit) AS BeginningPricePerUnit from document a inner join docdetail b ON a.documentid=b.documentid and a.shopid=b.shopid  inner join documenttype c ON a.documenttypeid=c.documenttypeid and a.shopid=c.shopid  left outer join " & TableName & "_Begin d ON b.ProductID=d.MaterialID where c.langid=1 and c.calculatestandardprofitloss=1 and a.documentstatus=2 and  MONTH(a.documentdate) = " & SelMonth.ToString & " AND YEAR(a.documentdate) = " & SelYear.ToString & " and  a.productlevelid=" & shopCostType.ToString & " group by b.ProductID"
                objDB.sqlExecute("Drop Table If Exists " & TableName & "_Stock", objCnn)
                objDB.sqlExecute("create table if not exists " & TableName & "_Stock (MaterialID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)
                objDB.sqlExecute("insert into " & TableName & "_Stock " & SQL, objCnn)

                ' Columns go in by position, so the literal 1 fills BeginningAmount. PricePerUnit
                ' falls back to the beginning price when the month's amount nets to 0; otherwise
                ' TotalPrice 500 over TotalAmount 20 gives 25. Only materials with stock movement
                ' appear, and those without receipts get NULL receive totals from the left join.
                SQL = " select a.MaterialID,TotalPrice,TotalAmount,BeginningPricePerUnit, 1, IF(TotalAmount = 0,BeginningPricePerUnit,TotalPrice/TotalAmount) AS PricePerUnit, RecTotalPrice, RecTotalAmount  from " & TableName & "_Stock a left outer join " & TableName & "_Rec b ON a.MaterialID=b.MaterialID"
                objDB.sqlExecute("Drop Table If Exists " & TableName, objCnn)
                objDB.sqlExecute("create table if not exists " & TableName & " (MaterialID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), BeginningAmount decimal(18,4), PricePerUnit decimal(18,4), RecTotalPrice decimal(18,4), RecTotalAmount decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)
                objDB.sqlExecute("insert into " & TableName & SQL, objCnn)
                ' The staging tables are removed after the final insert, leaving only TableName.
                objDB.sqlExecute("Drop Table If Exists " & TableName & "_Stock", objCnn)
                objDB.sqlExecute("Drop Table If Exists " & TableName & "_Begin", objCnn)
                objDB.sqlExecute("Drop Table If Exists " & TableName & "_Rec", objCnn)
            End If
        End If

    End Function

    ''' <summary>
    ''' Builds a per-material cost table without BeginningAmount or receive totals, and filters
    ''' every query by one level: the level's CalculateCostType when above 0, else 0. Unlike
    ''' MaterialStdCost, it reads no program property, and the beginning prices also require
    ''' calculatestandardprofitloss=1.
    ''' </summary>
    Public Function MaterialStdCost_Old(ByVal TableName As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim shopCostType As Integer
        Dim i As Integer
        Dim productLevelDT As New DataTable
        productLevelDT = GetProductLevel(ShopID, objCnn)
        shopCostType = 0
        If productLevelDT.Rows.Count > 0 Then
            If productLevelDT.Rows(0).Item("CalculateCostType") > 0 Then
                shopCostType = productLevelDT.Rows(0).Item("CalculateCostType")
            End If
        End If

        Dim SQL As String
        SQL = "select b.ProductID AS MaterialID,AVG(b.ProductPricePerUnit) from document a, docdetail b, documenttype c where a.documentid=b.documentid and a.shopid=b.shopid and a.documenttypeid=c.documenttypeid and a.shopid=c.shopid and c.langid=1 and c.calculatestandardprofitloss=1 and a.documenttypeid=10 and a.documentstatus=2 and MONTH(a.documentdate) = " & SelMonth.ToString & " AND YEAR(a.documentdate) = " & SelYear.ToString & " and a.productlevelid=" & shopCostType.ToString & " group by b.ProductID"
        objDB.sqlExecute("Drop Table If Exists " & TableName & "_Begin", objCnn)
        objDB.sqlExecute("create table if not exists " & TableName & "_Begin (MaterialID int, BeginningPricePerUnit decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)
        objDB.sqlExecute("insert into " & TableName & "_Begin " & SQL, objCnn)

        Dim BeginDT As DataTable
        BeginDT = objDB.List("select * from " & TableName & "_Begin", objCnn)
        Dim SQLSTR As New System.Text.StringBuilder
        Dim tmpId As String

        For i = 0 To BeginDT.Rows.Count - 1
            SQLSTR = SQLSTR.Append(BeginDT.Rows(i).Item("MaterialID").ToString & ",")
        Next
        SQLSTR = SQLSTR.Append("0")
        tmpId = SQLSTR.ToString
        If Trim(tmpId) = "" Then
            tmpId = "0"
        End If
        SQL = " select b.MaterialID,a.BeginningPricePerUnit from " & TableName & "_Begin a left outer join Materials b ON a.MaterialID=b.MaterialID where b.MaterialID is not NULL AND b.MaterialID NOT IN (" & tmpId & ")"
        objDB.sqlExecute("insert into " & TableName & "_Begin " & SQL, objCnn)

        ' The comma-joined tables sit in parentheses because MySQL gives JOIN higher precedence
        ' than the comma; without them the ON clause could not refer to b.ProductID.
        SQL = " select b.ProductID as MaterialID, sum(c.MovementInStock*b.ProductNetPrice) as totalPrice, sum(c.MovementInStock*b.UnitSmallAmount) as totalAmount,IF(d.BeginningPricePerUnit is NULL,0,d.BeginningPricePerUnit) AS BeginningPricePerUnit from (document a, docdetail b, documenttype c) left outer join " & TableName & "_Begin d ON b.ProductID=d.MaterialID where a.documentid=b.documentid and a.shopid=b.shopid and a.documenttypeid=c.documenttypeid and a.shopid=c.shopid and c.langid=1 and c.calculatestandardprofitloss=1 and a.documentstatus=2 and MONTH(a.documentdate) = " & SelMonth.ToString & " AND YEAR(a.documentdate) = " & SelYear.ToString & " and a.productlevelid=" & shopCostType.ToString & " group by b.ProductID"
        objDB.sqlExecute("Drop Table If Exists " & TableName & "_Stock", objCnn)
        objDB.sqlExecute("create table if not exists " & TableName & "_Stock (MaterialID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)
        objDB.sqlExecute("insert into " & TableName & "_Stock " & SQL, objCnn)

        ' Uses the same fallback as MaterialStdCost: a zero net amount takes the beginning price
        ' per unit.
        SQL = " select MaterialID,TotalPrice,TotalAmount,BeginningPricePerUnit,IF(TotalAmount = 0,BeginningPricePerUnit,TotalPrice/TotalAmount) AS PricePerUnit from " & TableName & "_Stock"
        objDB.sqlExecute("Drop Table If Exists " & TableName, objCnn)
        objDB.sqlExecute("create table if not exists " & TableName & " (MaterialID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), PricePerUnit decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)
        objDB.sqlExecute("insert into " & TableName & SQL, objCnn)
        objDB.sqlExecute("Drop Table If Exists " & TableName & "_Stock", objCnn)
        objDB.sqlExecute("Drop Table If Exists " & TableName & "_Begin", objCnn)

    End Function

    ''' <summary>
    ''' Turns sentinel IDs into level lists. 0 gives non-deleted levels above ID 1, -1 every
    ''' non-deleted level, -99 inventory levels including ID 1, -999 shop levels above ID 1, and
    ''' -9999 every shop level. Any other value gives the single level with that ID, which is empty
    ''' if it is deleted or absent. Rows sort by ProductLevelOrder then name, so a caller reading
    ''' row 0 gets the first in that order.
    ''' </summary>
    Public Function GetProductLevel(ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim SQL As String
        If ProductLevelID = 0 Or Not IsNumeric(ProductLevelID) Then
            SQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelName"
        Else
            If ProductLevelID = -1 Then
                SQL = "SELECT * FROM ProductLevel WHERE Deleted=0 ORDER BY ProductLevelOrder,ProductLevelName"
            Else
                If ProductLevelID = -99 Then
                    SQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsInv=1 ORDER BY ProductLevelOrder,ProductLevelName"
                Else
                    If ProductLevelID = -999 Then
                        SQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelName"
                    Else
                        If ProductLevelID = -9999 Then
                            SQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 ORDER BY ProductLevelOrder,ProductLevelName"
                        Else
                            SQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND ProductLevelID=" & ProductLevelID.ToString & " ORDER BY ProductLevelOrder,ProductLevelName"
                        End If

                    End If
                End If
            End If
        End If
        Return objDB.List(SQL, objCnn)
    End Function

    ''' <summary>
    ''' Accepts only comma-separated column names in any letter case, each with at most one
    ''' qualifier and an optional ASC or DESC. "a.ProductCode DESC, ProductName" passes, while text
    ''' with parentheses, quotes or semicolons fails. Callers paste the accepted text after ORDER
    ''' BY, so this check is what limits it to a column list.
    ''' </summary>
    Private Shared Function IsOrderByList(ByVal orderBy As String) As Boolean
        Return System.Text.RegularExpressions.Regex.IsMatch(orderBy, "^\s*\w+(\.\w+)?(\s+(ASC|DESC))?\s*(,\s*\w+(\.\w+)?(\s+(ASC|DESC))?\s*)*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Returns one row per product code matching the filters, with its cost from Productcosttable,
    ''' using two staging tables that are rebuilt and dropped within the call. Non-positive group,
    ''' department or product IDs and blank keywords add no condition.
    ''' </summary>
    Public Function SetProductCost(ByVal ProductGroupID As Integer, ByVal ProductDeptID As Integer, ByVal ProductID As Integer, ByVal Keywords As String, ByVal OrderParam As String,
                                   ByVal objCnn As MySqlConnection) As DataTable
        ' Blank or rejected sort text falls back to ProductCode. The sort is applied to
        ' DummyProductCostTemp, so it must name that table's columns through alias a.
        If Trim(OrderParam) = "" OrElse Not IsOrderByList(OrderParam) Then
            OrderParam = " a.ProductCode"
        End If
        Dim ParamSpec As String = ""
        If ProductID > 0 And IsNumeric(ProductID) Then
            ParamSpec = ParamSpec & " AND p.ProductID=" & ProductID.ToString
        End If

        '' by textbox
        If Trim(Keywords) <> "" Then
            ' Keywords are escaped before they go inside the quoted LIKE patterns, and they match
            ' anywhere in the code or the name.
            ParamSpec = ParamSpec & " AND (p.ProductCode LIKE '%" & MySqlHelper.EscapeString(Keywords) & "%'" & " OR p.ProductName LIKE '%" & MySqlHelper.EscapeString(Keywords) & "%')"
        End If

        If ProductGroupID > 0 Then
            ParamSpec = ParamSpec & " AND pd.ProductGroupID=" & ProductGroupID.ToString
        End If
        If ProductDeptID > 0 Then
            ParamSpec = ParamSpec & " AND pd.ProductDeptID=" & ProductDeptID.ToString
        End If

        ''create Dummy table
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductCost", objCnn)
        ' AUTO_INCREMENT gives each grouped code/name pair an ID, which is used below to pick a
        ' single row per code.
        objDB.sqlExecute("create table DummyProductCost (ID int AUTO_INCREMENT UNIQUE, TotalNum int, ProductCode varchar(100), ProductName varchar(100))", objCnn)

        Dim SQL As String
        SQL = "select count(*), p.ProductCode, p.ProductName from Products p, ProductDept pd, " & _
            "ProductGroup pg where p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND " & _
            "p.Deleted=0 AND pd.Deleted=0 AND pg.Deleted=0" & ParamSpec & " group by p.ProductCode,p.ProductName order by p.ProductCode"
        objDB.sqlExecute("insert into DummyProductCost (TotalNum,ProductCode,ProductName) " & SQL, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductCostTemp", objCnn)
        objDB.sqlExecute("create table DummyProductCostTemp (ProductCode varchar(100), ProductName varchar(100), ProductCost decimal(18,4))", objCnn)

        ' Ordering by code puts equal codes next to each other for the loop below.
        SQL = "select * from DummyProductCost a left outer join Productcosttable b ON a.ProductCode=b.ProductCode where 0=0 order by a.ProductCode"
        Dim ProductCostDT As DataTable
        ProductCostDT = objDB.List(SQL, objCnn)
        Dim i As Integer
        Dim tmpCode, selID, tmpID As String
        tmpCode = ""
        selID = ""
        tmpID = ""
        Dim SQLSTR As New System.Text.StringBuilder
        Dim DebugStr As String
        DebugStr = DebugStr & "<br>" & DateTimeUtil.CurrentDateTime()
        ' Keeps the ID of the first row in each run of equal ProductCode values. Rows with code A
        ' and ID 1, code A and ID 1, and code B and ID 2 build ",1,2", and the leading 0 then
        ' gives "0,1,2". The 0 matches no row because AUTO_INCREMENT starts at 1. A code grouped
        ' under two names keeps only its first ID.
        For i = 0 To ProductCostDT.Rows.Count - 1
            If tmpCode <> ProductCostDT.Rows(i).Item("ProductCode") Then
                SQLSTR = SQLSTR.Append("," & ProductCostDT.Rows(i).Item("ID").ToString)
            End If
            tmpCode = ProductCostDT.Rows(i).Item("ProductCode")
        Next
        tmpID = SQLSTR.ToString
        ' With no rows nothing is inserted, and the returned table is empty.
        If Trim(tmpID) <> "" Then
            tmpID = "0" & tmpID
            objDB.sqlExecute("insert into DummyProductCostTemp (ProductCode, ProductName, ProductCost) select a.ProductCode,a.ProductName,ProductCost from DummyProductCost a left outer join Productcosttable b ON a.ProductCode=b.ProductCode where ID IN (" & tmpID & ")", objCnn)
        End If

        SQL = "select * from DummyProductCostTemp a order by " & OrderParam
        Dim ProductCostDT4 As DataTable
        ProductCostDT4 = objDB.List(SQL, objCnn)

        ' Both staging tables are dropped only after the result has been read into ProductCostDT4.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductCost", objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductCostTemp", objCnn)
        Return ProductCostDT4
    End Function
    ''' <summary>
    ''' Lists the products of one level (ProductGroup.ProductLevelID = shopID) with their cost in
    ''' the given cost group. The left join keeps products that have no cost row in that group, and
    ''' their ProductCost is NULL. Filters work as in SetProductCost but on Products (a),
    ''' ProductGroup (pg) and ProductDept (pd). The final SQL is handed to InsertErrorDetail before
    ''' the query runs.
    ''' </summary>
    Public Function SetProductCostByProductCostGroup(ByVal productCostGroupID As Integer, ByVal shopID As Integer, ByVal productGroupID As Integer, ByVal productDeptID As Integer, ByVal productID As Integer, ByVal Keywords As String, ByVal OrderParam As String,
                                   ByVal objCnn As MySqlConnection) As DataTable
        If Trim(OrderParam) = "" OrElse Not IsOrderByList(OrderParam) Then
            OrderParam = " a.ProductCode"
        End If
        Dim SQL, ParamSpec As String
        ParamSpec = ""
        If productID > 0 And IsNumeric(productID) Then
            ParamSpec = ParamSpec & " AND a.ProductID=" & productID.ToString
        End If

        '' by textbox
        If Trim(Keywords) <> "" Then
            ParamSpec = ParamSpec & " AND (a.ProductCode LIKE '%" & MySqlHelper.EscapeString(Keywords) & "%'" & " OR a.ProductName LIKE '%" & MySqlHelper.EscapeString(Keywords) & "%')"
        End If

        If productGroupID > 0 Then
            ParamSpec = ParamSpec & " AND pg.ProductGroupID=" & productGroupID.ToString
        End If
        If productDeptID > 0 Then
            ParamSpec = ParamSpec & " AND pd.ProductDeptID=" & productDeptID.ToString
        End If

        ' A product appears once per matching cost row, so several rows in the same group repeat
        ' it.
        SQL = "select pg.*, pd.*,a.*, b.ProductCost, b.ProductCostGroupID " &
            "From ProductGroup pg INNER JOIN ProductDept pd ON pg.ProductGroupID = pd.ProductGroupID  " &
            "INNER JOIN Products a ON pd.ProductDeptID = a.ProductDeptID  " &
            "LEFT OUTER JOIN ProductCostTable b ON a.ProductID = b.ProductID AND b.ProductCostGroupID = " & productCostGroupID & " " &
            "Where pg.Deleted = 0 AND pd.Deleted=0 and a.Deleted=0 AND pg.ProductLevelID = " & shopID & " " & ParamSpec & " Order by " & OrderParam

        InsertErrorDetail(objDB, objCnn, SQL)
        Return objDB.List(SQL, objCnn)
    End Function

End Class
