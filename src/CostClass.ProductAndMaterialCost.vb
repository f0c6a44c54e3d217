Imports POSMySQL
Imports POSMySQL.GlobalFunctions
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient

Partial Public Class CostClass

    ''' <summary>
    ''' Upserts ProductCostTable rows keyed only by ProductCode. Each form key
    ''' ProductCode^&lt;code&gt; with a numeric value gives that product's cost; an existing row is
    ''' updated and a missing one is inserted. The method always returns Nothing.
    ''' </summary>
    Public Function UpdateProductCost(ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim FormFields As Collections.Specialized.NameValueCollection = Request.Form
        Dim keys As String() = FormFields.AllKeys()
        Dim rsExisting As DataTable
        Dim sqlStr As String
        Dim ResultStr As String = "Test Result<br>"

        For i As Integer = 0 To keys.GetUpperBound(0)
            ' The separator here is ^ rather than the colon used by the other update methods, so a
            ' product code containing a colon still splits into exactly two parts.
            Dim KeyParts() As String = keys(i).Split("^")
            If (KeyParts.Length = 2) Then
                If KeyParts(0) = "ProductCode" And IsNumeric(Request.Form(keys(i))) = True Then
                    ' The code comes from the key name, not the value, so it is escaped with
                    ' MySqlHelper.EscapeString before being quoted into each statement.
                    Dim StrSQLCheck As String = "select ProductCode from ProductCostTable where ProductCode='" & MySqlHelper.EscapeString(KeyParts(1)) & "'"

                    rsExisting = objDB.List(StrSQLCheck, objCnn)
                    If rsExisting.Rows.Count = 0 Then
                        sqlStr = "insert into ProductCostTable (ProductCode,ProductCost) values ('" & MySqlHelper.EscapeString(KeyParts(1)) & "'," & Replace(Request.Form(keys(i)), ",", "") & ")"
                        objDB.sqlExecute(sqlStr, objCnn)
                    Else
                        ' Unlike the insert, the update writes the cost as a quoted string and
                        ' leaves its conversion to MySQL.
                        sqlStr = "update ProductCostTable set ProductCost='" & Replace(Request.Form(keys(i)), ",", "") & "' where ProductCode='" & MySqlHelper.EscapeString(KeyParts(1)) & "'"
                        objDB.sqlExecute(sqlStr, objCnn)
                    End If

                    ResultStr = ResultStr & "<br>" & sqlStr
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Saves posted product costs for one product cost group: keys ProductID:&lt;id&gt; carry the
    ''' cost and ProductCostGroupIDUpdate carries the group. Rows in ProductCostTable are matched on
    ''' both ProductID and ProductCostGroupID, so the same product can hold a different cost in each
    ''' group.
    ''' </summary>
    Public Function UpdateUpdateProductCostByProductCostGroup(ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim FormFields As Collections.Specialized.NameValueCollection = Request.Form
        Dim keys As String() = FormFields.AllKeys()

        Dim rsExisting As DataTable

        Dim sqlCheck As String
        Dim sqlStr As String

        Dim productCostGroupID As Integer
        ' The group ID is parsed once before the loop. If it is not a whole number, no product row
        ' is written at all.
        Dim hasProductCostGroupID As Boolean = Integer.TryParse(Convert.ToString(Request.Form("ProductCostGroupIDUpdate")), productCostGroupID)

        Dim ResultStr As String = "Test Result<br>"

        For i As Integer = 0 To keys.GetUpperBound(0)
            Dim KeyParts() As String = keys(i).Split(":")

            If (KeyParts.Length = 2) Then
                ' Both the ID in the key and the posted cost must pass IsNumeric. A blank cost
                ' field fails this check and leaves the stored cost unchanged.
                If KeyParts(0) = "ProductID" And hasProductCostGroupID And IsNumeric(KeyParts(1)) = True And IsNumeric(Request.Form(keys(i))) = True Then
                    sqlCheck = "Select ProductID from ProductCostTable Where ProductID=" & KeyParts(1) & " AND ProductCostGroupID=" & productCostGroupID.ToString()

                    rsExisting = objDB.List(sqlCheck, objCnn)

                    If rsExisting.Rows.Count = 0 Then
                        sqlStr = "Insert into ProductCostTable (ProductCostGroupID, ProductID, ProductCost) values (" & productCostGroupID.ToString() & "," & KeyParts(1) & "," & Replace(Request.Form(keys(i)), ",", "") & ")"
                        objDB.sqlExecute(sqlStr, objCnn)
                    Else
                        ' Commas are removed before the cost is written, so "2,000" is stored as
                        ' 2000.
                        sqlStr = "Update ProductCostTable set ProductCost = " & Replace(Request.Form(keys(i)), ",", "") & " Where ProductID=" & KeyParts(1) & " AND ProductCostGroupID=" & productCostGroupID.ToString()
                        objDB.sqlExecute(sqlStr, objCnn)
                    End If
                    ResultStr = ResultStr & "<br>" & sqlStr
                End If
            End If
        Next

        ' This stamp tests the raw form value with IsNumeric rather than using the parsed ID. A
        ' value such as 5.0 therefore passes here even though TryParse rejected it and no rows
        ' were saved.
        If IsNumeric(Request.Form("ProductCostGroupIDUpdate")) = True Then
            Dim CurrentDateTime = DateTimeUtil.CurrentDateTime()
            objDB.sqlExecute("update ProductCostGroup set UpdateDate=" & CurrentDateTime & " where ProductCostGroupID=" & Request.Form("ProductCostGroupIDUpdate").ToString(), objCnn)
        End If

        Return ""
    End Function


    ''' <summary>
    ''' Returns product cost groups with the same derived columns as the material groups. An ID of 0
    ''' or less returns all groups, otherwise only the matching one, ordered by StartDate then
    ''' EndDate.
    ''' </summary>
    Public Function ProductCostGroup(ByVal productCostGroupID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlCriteria As String = ""
        If productCostGroupID > 0 And IsNumeric(productCostGroupID) = True Then
            sqlCriteria = sqlCriteria & " AND ProductCostGroupID=" & productCostGroupID.ToString()
        End If

        ' The end month and year are taken from the day before EndDate, so the range reads as
        ' inclusive of its last month. The WHERE 0=0 lets the optional criterion start with AND.
        Dim sqlSrch As String = "select CostGroupName,ProductCostGroupID, StartDate,EndDate,MONTH(StartDate) AS StartMonth, YEAR(StartDate) AS StartYear, MONTH(DATE_SUB(EndDate,INTERVAL 1 DAY)) AS EndMonth, YEAR(DATE_SUB(EndDate,INTERVAL 1 DAY)) AS EndYear, CONCAT(CostGroupName,':',CAST(MONTH(StartDate) AS CHAR),'/',CAST(YEAR(StartDate) AS CHAR),' - ',MONTH(DATE_SUB(EndDate,INTERVAL 1 DAY)),'/',YEAR(DATE_SUB(EndDate,INTERVAL 1 DAY))) AS DateRangeString from ProductCostGroup where 0=0 " & sqlCriteria & " order by StartDate,EndDate"
        Return objDB.List(sqlSrch, objCnn)
    End Function

    ''' <summary>
    ''' Uses the same query shape as ProductCostGroup, read from MaterialCostGroup.
    ''' MaterialPriceGroup builds the identical result from MaterialTransferPriceGroup.
    ''' </summary>
    Public Function MaterialCostGroup(ByVal MaterialCostGroupID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlCriteria As String = ""
        If MaterialCostGroupID > 0 And IsNumeric(MaterialCostGroupID) = True Then
            sqlCriteria = sqlCriteria & " AND MaterialCostGroupID=" & MaterialCostGroupID.ToString()
        End If

        Dim sqlSrch As String = "select CostGroupName,MaterialCostGroupID,StartDate,EndDate,MONTH(StartDate) AS StartMonth, YEAR(StartDate) AS StartYear, MONTH(DATE_SUB(EndDate,INTERVAL 1 DAY)) AS EndMonth, YEAR(DATE_SUB(EndDate,INTERVAL 1 DAY)) AS EndYear, CONCAT(CostGroupName,':',CAST(MONTH(StartDate) AS CHAR),'/',CAST(YEAR(StartDate) AS CHAR),' - ',MONTH(DATE_SUB(EndDate,INTERVAL 1 DAY)),'/',YEAR(DATE_SUB(EndDate,INTERVAL 1 DAY))) AS DateRangeString from MaterialCostGroup where 0=0 " & sqlCriteria & " order by StartDate,EndDate"
        Return objDB.List(sqlSrch, objCnn)
    End Function

    ''' <summary>
    ''' Lists live materials joined to their cost entry in the given material cost group. Each
    ''' filter applies only when its argument is positive or non-blank. OrderParam is inserted after
    ''' ORDER BY as written and defaults to the material code.
    ''' </summary>
    Public Function SetMaterialCost(ByVal MaterialCostGroupID As Integer, ByVal MaterialGroupID As Integer, ByVal MaterialDeptID As Integer, ByVal MaterialID As Integer, ByVal Keywords As String, ByVal OrderParam As String, ByVal objCnn As MySqlConnection) As DataTable
        If Trim(OrderParam) = "" Then OrderParam = " a.MaterialCode"
        Dim strCriteria As String = ""
        If MaterialID > 0 And IsNumeric(MaterialID) = True Then
            strCriteria = strCriteria & " AND a.MaterialID=" & MaterialID.ToString()
        End If

        If Trim(Keywords) <> "" Then
            ' The keyword is escaped with MySqlHelper.EscapeString and matched anywhere in the
            ' material code or name.
            strCriteria = strCriteria & " AND (a.MaterialCode LIKE '%" & MySqlHelper.EscapeString(Keywords) & "%' OR a.MaterialName LIKE '%" & MySqlHelper.EscapeString(Keywords) & "%')"
        End If

        If MaterialGroupID > 0 Then
            strCriteria = strCriteria & " AND mg.MaterialGroupID=" & MaterialGroupID.ToString()
        End If

        If MaterialDeptID > 0 Then
            strCriteria = strCriteria & " AND md.MaterialDeptID=" & MaterialDeptID.ToString()
        End If

        ' The group condition is part of the LEFT JOIN on materialcosttable, so materials without
        ' a cost in this group are still returned with null price and unit fields. The inner joins
        ' drop materials whose department or group row is absent.
        Dim sqlsrch As String = "select mg.*,md.*,a.*,b.SelectUnitLargeID,b.MaterialPrice,ul.UnitLargeName" & _
            " from materialgroup mg INNER JOIN materialdept md ON mg.materialgroupid=md.materialgroupid " & _
            " INNER JOIN materials a ON md.materialdeptid=a.materialdeptid " & _
            " left outer join materialcosttable b ON a.MaterialID=b.MaterialID AND b.MaterialCostGroupID=" & MaterialCostGroupID.ToString() & _
            " left outer join UnitLarge ul ON b.SelectUnitLargeID=ul.UnitLargeID " & _
            " where mg.deleted=0 and md.deleted=0 and a.deleted=0 " & strCriteria & " order by " & OrderParam
        Return objDB.List(sqlsrch, objCnn)
    End Function

    ''' <summary>
    ''' Returns every non-deleted material group ordered by code. MaterialGroupCodeName holds "code
    ''' - name" for display lists.
    ''' </summary>
    Public Function ListMaterialGroup(ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlStr As String
        sqlStr = "Select mg.*, CONCAT(mg.MaterialGroupCode, ' - ', mg.MaterialGroupName) as MaterialGroupCodeName " & _
                 "From MaterialGroup mg " & _
                 "Where Deleted = 0 " & _
                 "Order By MaterialGroupCode "
        Return objDB.List(sqlStr, objCnn)

    End Function

    ''' <summary>
    ''' Returns non-deleted material departments, restricted to one group only when materialGroupID
    ''' is positive.
    ''' </summary>
    Public Function ListMaterialDept(ByVal objCnn As MySqlConnection, ByVal materialGroupID As Integer) As DataTable
        Dim sqlStr As String
        Dim materialGroupCriteria As String = ""

        If materialGroupID > 0 Then
            materialGroupCriteria = " AND MaterialGroupID = " & materialGroupID & " "
        Else
            materialGroupCriteria = " "
        End If

        sqlStr = "Select md.*, CONCAT(md.MaterialDeptCode, ' - ', md.MaterialDeptName) as MaterialDeptCodeName " & _
                 "From MaterialDept md " & _
                 "Where Deleted = 0 " & materialGroupCriteria & _
                 "Order By MaterialDeptCode "
        Return objDB.List(sqlStr, objCnn)
    End Function


    ''' <summary>
    ''' Returns non-deleted product groups of one ProductLevelID. The shopID filter is always
    ''' applied, so a value of 0 returns only groups whose level is 0.
    ''' </summary>
    Public Function ListProductGroup(ByVal objCnn As MySqlConnection, ByVal shopID As Int32) As DataTable
        Dim sqlStr As String
        sqlStr = "Select pg.*, CONCAT(pg.ProductGroupCode, ' - ', pg.ProductGroupName) as ProductGroupCodeName " & _
                 "From ProductGroup pg " & _
                 "Where Deleted = 0 AND ProductLevelID = " & shopID & " " & _
                 "Order By ProductGroupCode "
        Return objDB.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Returns non-deleted departments under non-deleted groups. The shop and group filters are
    ''' each added only when positive. Rows are ordered by group code, then department code.
    ''' </summary>
    Public Function ListProductDept(ByVal objCnn As MySqlConnection, ByVal shopID As Int32, ByVal productGroupID As Int32) As DataTable
        Dim sqlStr As String
        Dim ExtraCriteria As String = ""

        If shopID > 0 Then
            ExtraCriteria = ExtraCriteria & " AND pg.ProductLevelID = " & shopID & " "
        End If

        If productGroupID > 0 Then
            ExtraCriteria = ExtraCriteria & " AND pg.ProductGroupID = " & productGroupID & " "
        End If

        sqlStr = "Select pg.ProductGroupCode, pd.*, CONCAT(pd.ProductDeptCode, ' - ', pd.ProductDeptName) as ProductDeptCodeName " & _
                 "From ProductGroup pg, ProductDept pd " & _
                 "Where pg.ProductGroupID = pd.ProductGroupID AND pg.Deleted = 0 AND pd.Deleted = 0 " & ExtraCriteria & _
                 "Order By ProductGroupCode, ProductDeptCode "
        Return objDB.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Saves posted material costs for one material cost group, mirroring UpdateMaterialPrice but
    ''' writing MaterialCostTable and MaterialCostGroup and checking the group ID with
    ''' Integer.TryParse. Keys MaterialID:&lt;id&gt; carry the price and MaterialUnit:&lt;id&gt; the
    ''' large unit.
    ''' </summary>
    Public Function UpdateMaterialCost(ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim FormFields As Collections.Specialized.NameValueCollection = Request.Form
        Dim keys As String() = FormFields.AllKeys()

        Dim rsExisting, rsUnitRatio As DataTable

        Dim sqlCheck, SqlUnitRatio As String

        Dim materialCostGroupID As Integer
        Dim hasMaterialCostGroupID As Boolean = Integer.TryParse(Convert.ToString(Request.Form("MaterialCostGroupIDUpdate")), materialCostGroupID)
        Dim sqlStr As String

        Dim ResultStr As String = "Test Result<br>"

        For i As Integer = 0 To keys.GetUpperBound(0)
            Dim KeyParts() As String = keys(i).Split(":")

            If (KeyParts.Length = 2) Then
                ' A row is written only when the group ID parsed and both the key's material ID
                ' and the posted price are numeric.
                If KeyParts(0) = "MaterialID" And hasMaterialCostGroupID And IsNumeric(KeyParts(1)) = True And IsNumeric(Request.Form(keys(i))) = True Then
                    sqlCheck = "Select MaterialID from MaterialCostTable Where MaterialID=" & KeyParts(1) & " AND MaterialCostGroupID=" & materialCostGroupID.ToString()

                    rsExisting = objDB.List(sqlCheck, objCnn)
                    Dim LargeName As String = "MaterialUnit:" & KeyParts(1)
                    Dim LargeID
                    LargeID = Request.Form(LargeName)

                    ' Without a numeric unit the material is skipped, because UnitSmallID and
                    ' UnitSmallRatio are copied from that unit's first UnitRatio row.
                    If IsNumeric(LargeID) = True Then
                        SqlUnitRatio = "SELECT * FROM UnitRatio WHERE UnitLargeID=" + Request.Form(LargeName)
                        rsUnitRatio = objDB.List(SqlUnitRatio, objCnn)

                        ' If no row exists for this material and group, a new one is inserted.
                        ' Otherwise the existing row's price, unit and ratio are overwritten.
                        If rsExisting.Rows.Count = 0 Then
                            sqlStr = "Insert into MaterialCostTable (MaterialCostGroupID,MaterialID,SelectUnitLargeID,MaterialPrice,UnitSmallID,UnitSmallRatio) " & _
                                     "values (" & materialCostGroupID.ToString() & "," & KeyParts(1) & "," & Request.Form(LargeName) & "," & Replace(Request.Form(keys(i)), ",", "") & "," & rsUnitRatio.Rows(0).Item("UnitSmallID").ToString() & "," & rsUnitRatio.Rows(0).Item("UnitSmallRatio").ToString() & ")"
                            objDB.sqlExecute(sqlStr, objCnn)
                        Else
                            sqlStr = "Update MaterialCostTable set MaterialPrice=" & Replace(Request.Form(keys(i)), ",", "") & ",SelectUnitLargeID=" & Request.Form(LargeName) & _
                                     ",UnitSmallID=" & rsUnitRatio.Rows(0).Item("UnitSmallID").ToString() & ",UnitSmallRatio=" & rsUnitRatio.Rows(0).Item("UnitSmallRatio").ToString() & _
                                     " where MaterialID=" & KeyParts(1) & " AND MaterialCostGroupID=" & materialCostGroupID.ToString()
                            objDB.sqlExecute(sqlStr, objCnn)
                        End If

                        ResultStr = ResultStr & "<br>" & sqlStr
                    End If
                End If
            End If
        Next

        ' The group's UpdateDate is stamped after the loop whenever the raw group value is
        ' numeric, whether or not any material row was written.
        If IsNumeric(Request.Form("MaterialCostGroupIDUpdate")) = True Then
            Dim CurrentDateTime = DateTimeUtil.CurrentDateTime()
            objDB.sqlExecute("update MaterialCostGroup set UpdateDate=" & CurrentDateTime & " where MaterialCostGroupID=" & Request.Form("MaterialCostGroupIDUpdate").ToString(), objCnn)
        End If

        Return ""

    End Function

End Class
