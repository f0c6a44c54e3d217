Imports MySql.Data.MySqlClient

Partial Public Class CostClass
    ''' <summary>
    ''' Returns transfer-price groups: all of them when MaterialCostGroupID is 0 or negative,
    ''' otherwise only the matching one. Rows are ordered by StartDate, then EndDate.
    ''' </summary>
    Public Function MaterialPriceGroup(ByVal MaterialCostGroupID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlSelect As String = ""
        ' Only a positive ID narrows the query. The text is appended after the fixed "where 0=0",
        ' so it can start with AND.
        If MaterialCostGroupID > 0 And IsNumeric(MaterialCostGroupID) Then
            sqlSelect = sqlSelect & " AND MaterialCostGroupID=" & MaterialCostGroupID.ToString
        End If
        ' EndDate is treated as the first day after the range, so the end month and year come from
        ' the day before it. An EndDate on the first of a month therefore reports the previous
        ' month. DateRangeString joins these as CostGroupName:StartMonth/StartYear -
        ' EndMonth/EndYear.
        Dim strSelect As String = "select CostGroupName,MaterialCostGroupID,StartDate,EndDate,MONTH(StartDate) AS StartMonth, YEAR(StartDate) AS StartYear, MONTH(DATE_SUB(EndDate,INTERVAL 1 DAY)) AS EndMonth, YEAR(DATE_SUB(EndDate,INTERVAL 1 DAY)) AS EndYear, CONCAT(CostGroupName,':',CAST(MONTH(StartDate) AS CHAR),'/',CAST(YEAR(StartDate) AS CHAR),' - ',MONTH(DATE_SUB(EndDate,INTERVAL 1 DAY)),'/',YEAR(DATE_SUB(EndDate,INTERVAL 1 DAY))) AS DateRangeString from MaterialTransferPriceGroup where 0=0 " & sqlSelect & " order by StartDate,EndDate"
        MaterialPriceGroup = objDB.List(strSelect, objCnn)
    End Function
    ''' <summary>
    ''' Lists live materials with the transfer price and large unit recorded for them in the given
    ''' cost group. The group, department, material and keyword arguments each add a filter only
    ''' when set. OrderParam is placed verbatim after ORDER BY and defaults to the material code.
    ''' </summary>
    Public Function SetMaterialPrice(ByVal MaterialCostGroupID As Integer, ByVal MaterialGroupID As Integer, ByVal MaterialDeptID As Integer, ByVal MaterialID As Integer, ByVal Keywords As String, ByVal OrderParam As String, ByVal objCnn As MySqlConnection) As DataTable
        If Trim(OrderParam) = "" Then
            OrderParam = " a.MaterialCode"
        End If
        Dim sqlSelect As String
        If MaterialID > 0 And IsNumeric(MaterialID) Then
            sqlSelect = sqlSelect & " AND a.MaterialID=" & MaterialID.ToString
        End If
        If Trim(Keywords) <> "" Then
            ' Backslashes and single quotes are doubled so the keyword stays inside the quoted
            ' LIKE literal. The surrounding % signs make it a substring match on either code or
            ' name.
            Dim SafeKeywords As String = Replace(Replace(Keywords, "\", "\\"), "'", "''")
            sqlSelect = sqlSelect & " AND (a.MaterialCode LIKE '%" & SafeKeywords & "%' OR a.MaterialName LIKE '%" & SafeKeywords & "%')"
        End If
        If MaterialGroupID > 0 Then 'Group
            sqlSelect = sqlSelect & " AND mg.MaterialGroupID=" & MaterialGroupID.ToString
        End If
        If MaterialDeptID > 0 Then 'Department
            sqlSelect = sqlSelect & " AND md.MaterialDeptID=" & MaterialDeptID.ToString
        End If
        ' The cost-group test sits in the ON clause rather than WHERE, so a material with no price
        ' row in that group still appears, with null SelectUnitLargeID, MaterialPrice and
        ' UnitLargeName. Deleted groups, departments and materials are excluded.
        Dim strSelect As String = "select mg.*,md.*,a.*,b.SelectUnitLargeID,b.MaterialPrice,ul.UnitLargeName from materialgroup mg, materialdept md, materials a left outer join MaterialTransferPriceTable b ON a.MaterialID=b.MaterialID AND b.MaterialCostGroupID=" & MaterialCostGroupID.ToString & " left outer join UnitLarge ul ON b.SelectUnitLargeID=ul.UnitLargeID where mg.materialgroupid=md.materialgroupid and md.materialdeptid=a.materialdeptid and mg.deleted=0 and md.deleted=0 and a.deleted=0 " & sqlSelect & " order by " & OrderParam
        SetMaterialPrice = objDB.List(strSelect, objCnn)
    End Function
    ''' <summary>
    ''' Saves posted transfer prices for one cost group. Each key MaterialID:&lt;id&gt; carries a
    ''' price, MaterialUnit:&lt;id&gt; carries the chosen large unit, and MaterialCostGroupIDUpdate
    ''' carries the group. Each material whose values are all numeric is inserted or updated in
    ''' MaterialTransferPriceTable.
    ''' </summary>
    Public Function UpdateMaterialPrice(ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim FormFields As System.Collections.Specialized.NameValueCollection
        FormFields = Request.Form
        Dim keys As String() = FormFields.AllKeys
        Dim rsExisting As DataTable
        Dim i As Integer
        Dim KeyParts As String()
        Dim Update_LastDateTime As String
        Dim LargeName As String
        Dim sqlStr As String
        Dim ResultStr As String = "Test Result<br>"
        For i = 0 To keys.GetUpperBound(0)
            ' A key without exactly one colon, such as MaterialCostGroupIDUpdate, splits into a
            ' length other than 2 and is ignored. MaterialUnit keys split into two parts but fail
            ' the MaterialID test below.
            KeyParts = keys(i).Split(New [Char]() {":"})
            If KeyParts.Length = 2 Then
                If KeyParts(0) = "MaterialID" And IsNumeric(KeyParts(1)) And IsNumeric(Request.Form(keys(i))) And IsNumeric(Request.Form("MaterialCostGroupIDUpdate")) Then
                    rsExisting = objDB.List("select MaterialID from MaterialTransferPriceTable where MaterialID=" & KeyParts(1) & " AND MaterialCostGroupID=" & Request.Form("MaterialCostGroupIDUpdate").ToString, objCnn)
                    LargeName = "MaterialUnit:" & KeyParts(1)
                    ' A material whose unit field is missing or not numeric is skipped entirely,
                    ' even if its price is valid.
                    If IsNumeric(Request.Form(LargeName)) Then
                        ' UnitSmallID and UnitSmallRatio for the stored row are copied from the
                        ' first UnitRatio row of the chosen large unit.
                        Dim TempUnitRatio As DataTable = objDB.List("SELECT * FROM UnitRatio WHERE UnitLargeID=" + Request.Form(LargeName), objCnn)
                        If rsExisting.Rows.Count = 0 Then
                            ' Thousands separators are stripped from the price, so "1,250.50" is
                            ' written as 1250.50.
                            sqlStr = "insert into MaterialTransferPriceTable (MaterialCostGroupID,MaterialID,SelectUnitLargeID,MaterialPrice,UnitSmallID,UnitSmallRatio) values (" + Request.Form("MaterialCostGroupIDUpdate").ToString + "," + KeyParts(1) + "," + Request.Form(LargeName) + "," + Replace(Request.Form(keys(i)), ",", "") + "," + TempUnitRatio.Rows(0).Item("UnitSmallID").ToString + "," + TempUnitRatio.Rows(0).Item("UnitSmallRatio").ToString + ")"
                            objDB.sqlExecute(sqlStr, objCnn)
                        Else
                            sqlStr = "update MaterialTransferPriceTable set MaterialPrice=" + Replace(Request.Form(keys(i)), ",", "") + ",SelectUnitLargeID=" + Request.Form(LargeName) + ",UnitSmallID=" + TempUnitRatio.Rows(0).Item("UnitSmallID").ToString + ",UnitSmallRatio=" + TempUnitRatio.Rows(0).Item("UnitSmallRatio").ToString + " where MaterialID=" + KeyParts(1) + " AND MaterialCostGroupID=" + Request.Form("MaterialCostGroupIDUpdate").ToString
                            objDB.sqlExecute(sqlStr, objCnn)
                        End If
                        ResultStr = ResultStr & "<br>" & sqlStr
                    End If
                End If
            End If
        Next
        ' The group's UpdateDate is stamped whenever the group ID is numeric, even when no
        ' material row was written. The timestamp text is placed in the SQL unquoted.
        If IsNumeric(Request.Form("MaterialCostGroupIDUpdate")) Then
            Update_LastDateTime = DateTimeUtil.CurrentDateTime
            objDB.sqlExecute("update MaterialTransferPriceGroup set UpdateDate=" & Update_LastDateTime & " where MaterialCostGroupID=" & Request.Form("MaterialCostGroupIDUpdate").ToString, objCnn)
        End If
    End Function
    ''' <summary>
    ''' Creates a transfer-price group when MaterialCostGroupID is -1 and otherwise rewrites the
    ''' group with that ID. StartDate and EndDate go into the SQL as given, unquoted. Nothing is
    ''' written when either date is blank, yet "Success" is returned in every case.
    ''' </summary>
    Public Function AddUpdatePriceGroup(ByVal GroupName As String, ByVal MaterialCostGroupID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal StaffID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim message As String = ""
        Dim Temp As DataTable
        Dim CostGroupID As Integer
        Dim Added_LastDateTime As String = DateTimeUtil.CurrentDateTime
        If Trim(StartDate) <> "" And Trim(EndDate) <> "" Then
            If MaterialCostGroupID = -1 Then
                ' A new ID is one more than the current maximum, so a highest ID of 7 gives 8. On
                ' an empty table MAX yields NULL, IsNumeric fails, and the ID starts at 1.
                Temp = objDB.List("select Max(MaterialCostGroupID) AS MaxID from MaterialTransferPriceGroup", objCnn)
                If IsNumeric(Temp.Rows(0).Item("MaxID")) Then
                    CostGroupID = Temp.Rows(0).Item("MaxID") + 1
                Else
                    CostGroupID = 1
                End If
                ' The same staff ID and timestamp fill both the insert and the update columns of a
                ' new group.
                objDB.sqlExecute("insert into MaterialTransferPriceGroup (MaterialCostGroupID,CostGroupName,StartDate,EndDate,InsertStaffID,UpdateStaffID,InsertDate,UpdateDate) values (" & CostGroupID.ToString & ",'" & Replace(Replace(GroupName, "\", "\\"), "'", "''") & "'," & StartDate & "," & EndDate & "," & StaffID.ToString & "," & StaffID.ToString & "," & Added_LastDateTime & "," & Added_LastDateTime & ")", objCnn)
            Else
                objDB.sqlExecute("update MaterialTransferPriceGroup set StartDate=" & StartDate & ",EndDate=" & EndDate & ",UpdateStaffID=" & StaffID.ToString & ",UpdateDate=" & Added_LastDateTime & ",CostGroupName='" & Replace(Replace(GroupName, "\", "\\"), "'", "''") & "' where MaterialCostGroupID=" & MaterialCostGroupID.ToString, objCnn)
            End If
        End If
        Return "Success"
    End Function
End Class
