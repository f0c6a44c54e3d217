Imports MySql.Data.MySqlClient

Partial Public Class CostClass
    Public Function MaterialPriceGroup(ByVal MaterialCostGroupID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlSelect As String = ""
        If MaterialCostGroupID > 0 And IsNumeric(MaterialCostGroupID) Then
            sqlSelect = sqlSelect & " AND MaterialCostGroupID=" & MaterialCostGroupID.ToString
        End If
        Dim strSelect As String = "select CostGroupName,MaterialCostGroupID,StartDate,EndDate,MONTH(StartDate) AS StartMonth, YEAR(StartDate) AS StartYear, MONTH(DATE_SUB(EndDate,INTERVAL 1 DAY)) AS EndMonth, YEAR(DATE_SUB(EndDate,INTERVAL 1 DAY)) AS EndYear, CONCAT(CostGroupName,':',CAST(MONTH(StartDate) AS CHAR),'/',CAST(YEAR(StartDate) AS CHAR),' - ',MONTH(DATE_SUB(EndDate,INTERVAL 1 DAY)),'/',YEAR(DATE_SUB(EndDate,INTERVAL 1 DAY))) AS DateRangeString from MaterialTransferPriceGroup where 0=0 " & sqlSelect & " order by StartDate,EndDate"
        MaterialPriceGroup = objDB.List(strSelect, objCnn)
    End Function
    Public Function SetMaterialPrice(ByVal MaterialCostGroupID As Integer, ByVal MaterialGroupID As Integer, ByVal MaterialDeptID As Integer, ByVal MaterialID As Integer, ByVal Keywords As String, ByVal OrderParam As String, ByVal objCnn As MySqlConnection) As DataTable
        If Trim(OrderParam) = "" Then
            OrderParam = " a.MaterialCode"
        End If
        Dim sqlSelect As String
        If MaterialID > 0 And IsNumeric(MaterialID) Then
            sqlSelect = sqlSelect & " AND a.MaterialID=" & MaterialID.ToString
        End If
        If Trim(Keywords) <> "" Then
            Dim SafeKeywords As String = Replace(Replace(Keywords, "\", "\\"), "'", "''")
            sqlSelect = sqlSelect & " AND (a.MaterialCode LIKE '%" & SafeKeywords & "%' OR a.MaterialName LIKE '%" & SafeKeywords & "%')"
        End If
        If MaterialGroupID > 0 Then 'Group
            sqlSelect = sqlSelect & " AND mg.MaterialGroupID=" & MaterialGroupID.ToString
        End If
        If MaterialDeptID > 0 Then 'Department
            sqlSelect = sqlSelect & " AND md.MaterialDeptID=" & MaterialDeptID.ToString
        End If
        Dim strSelect As String = "select mg.*,md.*,a.*,b.SelectUnitLargeID,b.MaterialPrice,ul.UnitLargeName from materialgroup mg, materialdept md, materials a left outer join MaterialTransferPriceTable b ON a.MaterialID=b.MaterialID AND b.MaterialCostGroupID=" & MaterialCostGroupID.ToString & " left outer join UnitLarge ul ON b.SelectUnitLargeID=ul.UnitLargeID where mg.materialgroupid=md.materialgroupid and md.materialdeptid=a.materialdeptid and mg.deleted=0 and md.deleted=0 and a.deleted=0 " & sqlSelect & " order by " & OrderParam
        SetMaterialPrice = objDB.List(strSelect, objCnn)
    End Function
    Public Function UpdateMaterialPrice(ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim po As System.Collections.Specialized.NameValueCollection
        po = Request.Form
        Dim str As String() = po.AllKeys
        Dim Temp As DataTable
        Dim i As Integer
        Dim StrArray As String()
        Dim Update_LastDateTime As String
        Dim OrderNo As String
        Dim myvalue As String
        Dim mystr As String = "Test Result<br>"
        For i = 0 To str.GetUpperBound(0)
            Dim mystring As String = str(i)
            StrArray = mystring.Split(New [Char]() {":"})
            If StrArray.Length = 2 Then
                If StrArray(0) = "MaterialID" And IsNumeric(StrArray(1)) And IsNumeric(Request.Form(str(i))) And IsNumeric(Request.Form("MaterialCostGroupIDUpdate")) Then
                    Temp = objDB.List("select MaterialID from MaterialTransferPriceTable where MaterialID=" & StrArray(1) & " AND MaterialCostGroupID=" & Request.Form("MaterialCostGroupIDUpdate").ToString, objCnn)
                    OrderNo = "MaterialUnit:" & StrArray(1)
                    If IsNumeric(Request.Form(OrderNo)) Then
                        Dim TempUnitRatio As DataTable = objDB.List("SELECT * FROM UnitRatio WHERE UnitLargeID=" + Request.Form(OrderNo), objCnn)
                        If Temp.Rows.Count = 0 Then
                            myvalue = "insert into MaterialTransferPriceTable (MaterialCostGroupID,MaterialID,SelectUnitLargeID,MaterialPrice,UnitSmallID,UnitSmallRatio) values (" + Request.Form("MaterialCostGroupIDUpdate").ToString + "," + StrArray(1) + "," + Request.Form(OrderNo) + "," + Replace(Request.Form(str(i)), ",", "") + "," + TempUnitRatio.Rows(0).Item("UnitSmallID").ToString + "," + TempUnitRatio.Rows(0).Item("UnitSmallRatio").ToString + ")"
                            objDB.sqlExecute(myvalue, objCnn)
                        Else
                            myvalue = "update MaterialTransferPriceTable set MaterialPrice=" + Replace(Request.Form(str(i)), ",", "") + ",SelectUnitLargeID=" + Request.Form(OrderNo) + ",UnitSmallID=" + TempUnitRatio.Rows(0).Item("UnitSmallID").ToString + ",UnitSmallRatio=" + TempUnitRatio.Rows(0).Item("UnitSmallRatio").ToString + " where MaterialID=" + StrArray(1) + " AND MaterialCostGroupID=" + Request.Form("MaterialCostGroupIDUpdate").ToString
                            objDB.sqlExecute(myvalue, objCnn)
                        End If
                        mystr = mystr & "<br>" & myvalue
                    End If
                End If
            End If
        Next
        If IsNumeric(Request.Form("MaterialCostGroupIDUpdate")) Then
            Update_LastDateTime = DateTimeUtil.CurrentDateTime
            objDB.sqlExecute("update MaterialTransferPriceGroup set UpdateDate=" & Update_LastDateTime & " where MaterialCostGroupID=" & Request.Form("MaterialCostGroupIDUpdate").ToString, objCnn)
        End If
    End Function
    Public Function AddUpdatePriceGroup(ByVal GroupName As String, ByVal MaterialCostGroupID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal StaffID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim message As String = ""
        Dim Temp As DataTable
        Dim CostGroupID As Integer
        Dim Added_LastDateTime As String = DateTimeUtil.CurrentDateTime
        If Trim(StartDate) <> "" And Trim(EndDate) <> "" Then
            If MaterialCostGroupID = -1 Then
                Temp = objDB.List("select Max(MaterialCostGroupID) AS MaxID from MaterialTransferPriceGroup", objCnn)
                If IsNumeric(Temp.Rows(0).Item("MaxID")) Then
                    CostGroupID = Temp.Rows(0).Item("MaxID") + 1
                Else
                    CostGroupID = 1
                End If
                objDB.sqlExecute("insert into MaterialTransferPriceGroup (MaterialCostGroupID,CostGroupName,StartDate,EndDate,InsertStaffID,UpdateStaffID,InsertDate,UpdateDate) values (" & CostGroupID.ToString & ",'" & Replace(Replace(GroupName, "\", "\\"), "'", "''") & "'," & StartDate & "," & EndDate & "," & StaffID.ToString & "," & StaffID.ToString & "," & Added_LastDateTime & "," & Added_LastDateTime & ")", objCnn)
            Else
                objDB.sqlExecute("update MaterialTransferPriceGroup set StartDate=" & StartDate & ",EndDate=" & EndDate & ",UpdateStaffID=" & StaffID.ToString & ",UpdateDate=" & Added_LastDateTime & ",CostGroupName='" & Replace(Replace(GroupName, "\", "\\"), "'", "''") & "' where MaterialCostGroupID=" & MaterialCostGroupID.ToString, objCnn)
            End If
        End If
        Return "Success"
    End Function
End Class
