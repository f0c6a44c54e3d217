Imports System.Math
Imports POSMySQL.MySQLDB
Imports MySql.Data.MySqlClient
Imports POSDBSQLFront.DBFront
Imports BackOfficeClass.Configuration

Partial Public Class CostClass

    ''' <summary>
    ''' Renders the sales-and-cost report as HTML rows appended to outputString, from rows that must
    ''' arrive ordered by product group and then department. A first pass over dtTable totals
    ''' amount, net sale, retail and cost for the whole report, and these totals are the
    ''' denominators of the share columns. A second pass writes one row per product. Whenever the
    ''' group or department code changes, it closes the previous department and group with subtotal
    ''' rows and opens a new header. After the loop the last department, the last group and a grand
    ''' total are written, and grandTotal receives the summed net sale.
    ''' </summary>
    Public Function SaleCostReportByProductOutput(ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal dtTable As DataTable, ByVal objCnn As MySqlConnection) As String

        outputString = ""

        Dim tmpBGColor As String
        Dim strProductGroupCodeControl, strProductDeptCodeControl, strProductDeptCodeRow, strProductGroupCodeRow As String
        Dim linecount As Integer
        Dim i As Integer
        ' Running totals per discount column: index 1 for price promotion, 2 member, 3 staff, 4
        ' coupon, 5 voucher, and 6 for both other-percent and each-product-other discounts.
        ' Indexes 0 and 7 are not filled in this method.
        Dim tmpArray(0 To 7) As Double
        Dim AdditionalInfor As String
        Dim strVATType As String
        Dim outputNewString As String

        Dim tmpOutput As String = ""

        ' Dept values cover the department being printed and reset at each header. Group values
        ' collect finished departments and reset at each group change. Grand values run over the
        ' whole table.
        Dim DeptSoldAmount, GroupSoldAmount, ProductSoldAmount, DeptTotalCostAmount, GroupTotalCostAmount, ProductTotalCostAmount, DeptTotalSale, GroupTotalSale, ProductTotalSale, DeptCostPercent, GroupCostPercent, ProductCostPercent, DeptProfitPercent, GroupProfitPercent, ProductProfitPercent, DeptTotalProfit, GroupTotalProfit, ProductTotalProfit, DeptTotalVAT, GroupTotalVAT, ProductTotalVAT As Double
        Dim GroupTotalRetail As Double = 0
        Dim DeptTotalCost As Double
        Dim DeptTotalCostPercent, DeptTotalProfitPercent As Double
        Dim GroupTotalCost As Double
        Dim GroupTotalCostPercent, GroupTotalProfitPercent As Double
        Dim TotalCost As Double
        Dim ProductTotalVATPercent, TotalCostPercent, TotalProfitPercent, TotalVAT As Double
        Dim ItemDiscount, TotalProfit, TotalSale, DeptTotalRetail, TotalRetail, ReceiptDiscount, TotalDiscount As Double
        Dim DeptTotalDiscount, GroupTotalDiscount, GrandSoldAmount As Double
        Dim GrandTotalSale, GrandTotalCost, GrandTotalProfit, GrandTotalCostPercent, GrandTotalProfitPercent, GrandTotalDiscount, GrandTotalRetail As Double

        'Initial Value
        GrandTotalRetail = 0
        TotalProfit = 0
        TotalCostPercent = 0
        TotalProfitPercent = 0
        TotalSale = 0
        GrandTotalProfit = 0
        ReceiptDiscount = 0
        GrandTotalDiscount = 0
        GrandTotalSale = 0
        GrandTotalCost = 0
        GrandSoldAmount = 0
        ProductTotalSale = 0
        ProductTotalCostAmount = 0

        GrandTotalProfitPercent = 0
        ' Department and product rows use tmpBGColor, group subtotals use GrayBGColor, and headers
        ' use AdminBGColor.
        tmpBGColor = "white"
        Dim objShopDB As CPreferences = New CPreferences
        DeptTotalCost = 0
        TotalCost = 0
        GroupTotalCost = 0
        Dim dtProperty As DataTable = objShopDB.PropertyInfo(1, objCnn)
        ' ChkCostingType decides how CostPerUnit is read for rows with ProductSetType 6 or 7. When
        ' it is -1, those rows are costed like any other product.
        Dim CostingType As Integer = ChkCostingType(objCnn)
        Dim HeaderClass As String = "smallText"
        linecount = 1
        Dim TotalSalesValue, TotalRetailValue As Double
        TotalSalesValue = 0
        TotalRetailValue = 0
        Dim AmountSum As Double = 0
        ' First pass. It writes 0 over DBNull SalePrice and TotalRetailPrice in dtTable itself, so
        ' the discount subtraction in the second pass never meets DBNull.
        For i = 0 To dtTable.Rows.Count - 1
            If Not IsDBNull(dtTable.Rows(i).Item("Amount")) Then AmountSum += dtTable.Rows(i).Item("Amount")

            If IsDBNull(dtTable.Rows(i).Item("SalePrice")) Then dtTable.Rows(i).Item("SalePrice") = 0
            TotalSalesValue += dtTable.Rows(i).Item("SalePrice")

            If IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then dtTable.Rows(i).Item("TotalRetailPrice") = 0
            TotalRetailValue += dtTable.Rows(i).Item("TotalRetailPrice")

            ' Cost rule shared with the second pass. For set type 6 or 7, unless CostingType is
            ' -1, CostPerUnit is already the whole line's cost and is added once. Otherwise it is
            ' multiplied by Amount, for example 12.50 × 4 = 50.00. Rows without a cost add
            ' nothing.
            If Not IsDBNull(dtTable.Rows(i).Item("CostPerUnit")) Then
                If (dtTable.Rows(i).Item("ProductSetType") = 6 Or dtTable.Rows(i).Item("ProductSetType") = 7) And Not (CostingType = -1) Then
                    TotalCost += (dtTable.Rows(i).Item("CostPerUnit"))
                Else
                    TotalCost += (dtTable.Rows(i).Item("CostPerUnit") * dtTable.Rows(i).Item("Amount"))
                End If
            End If
        Next

        ' Second pass. Header, subtotal and product rows are decided by comparing this row's codes
        ' with the control codes kept from the previous row.
        For i = 0 To dtTable.Rows.Count - 1

            ' DBNull codes become empty strings, so consecutive rows without a group or department
            ' compare equal and stay in one block.
            If Not IsDBNull(dtTable.Rows(i).Item("ProductGroupCode")) Then
                strProductGroupCodeRow = dtTable.Rows(i).Item("ProductGroupCode")
            Else
                strProductGroupCodeRow = ""
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("ProductDeptCode")) Then
                strProductDeptCodeRow = dtTable.Rows(i).Item("ProductDeptCode")
            Else
                strProductDeptCodeRow = ""
            End If

            ' A break happens on the first row or when either code differs from the previous row.
            ' A department change within the same group closes only the department, while a group
            ' change closes both.
            If strProductGroupCodeControl = strProductGroupCodeRow And strProductDeptCodeControl = strProductDeptCodeRow And i <> 0 Then
            Else
                ' Closes the previous department, taking its name from row i - 1, then rolls its
                ' totals into the group accumulators. Cost is not rolled here, because
                ' GroupTotalCost is added per product further down.
                If Not i = 0 Then
                    outputString &= "<tr bgColor=""" & tmpBGColor & """>"
                    'SubTotal Section
                    outputString += "<td colspan=""4"" align=""right"" class=""" + HeaderClass + """>" + "Summary for " + dtTable.Rows(i - 1).Item("ProductDeptName") + "</td>"
                    outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptSoldAmount, "##,##0.0") & "</td>"
                    ' Share columns divide by the report-wide totals from the first pass: 12 units
                    ' of 40 gives 30.00%. These are Double divisions, so a zero total yields
                    ' Infinity or NaN text rather than an error.
                    outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptSoldAmount / AmountSum * 100, "##,##0.00") & "%</td>"
                    outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptTotalRetail, "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptTotalRetail / TotalRetailValue * 100, "##,##0.00") & "%</td>"
                    outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptTotalDiscount, "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptTotalSale, "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptTotalSale / TotalSalesValue * 100, "##,##0.00") & "%</td>"
                    ' The empty cell sits under the unit-cost column, which keeps the subtotal
                    ' aligned with the 17 cells of a product row.
                    outputString &= "<td></td>"
                    outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptTotalCost, "##,##0.00") & "</td>"
                    ' Department cost and margin percentages divide by the department's own net
                    ' sale. A cost of 60 on a sale of 200 gives 30.00% cost and 70.00% margin.
                    outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptTotalCost * 100 / DeptTotalSale, "##,##0.00") & "%</td>"
                    outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptTotalSale - DeptTotalCost, "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format((DeptTotalSale - DeptTotalCost) * 100 / DeptTotalSale, "##,##0.00") & "%</td>"
                    outputString &= "<td></td></tr>"
                    GroupTotalDiscount += DeptTotalDiscount
                    GroupSoldAmount += DeptSoldAmount
                    GroupTotalSale += DeptTotalSale
                    GroupTotalRetail += DeptTotalRetail
                End If

                ' On a group change the finished group's subtotal is written (never before the
                ' first row). All group accumulators, including cost, then restart at zero.
                If Not strProductGroupCodeControl = strProductGroupCodeRow Then
                    If Not i = 0 Then
                        outputString &= "<tr bgColor=""" & GrayBGColor & """>"
                        'SubTotal Section
                        outputString += "<td colspan=""4"" align=""right"" class=""" + HeaderClass + """>" + "Summary for " + dtTable.Rows(i - 1).Item("ProductGroupName") + " group</td>"
                        outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GroupSoldAmount, "##,##0.0") & "</td>"
                        outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GroupSoldAmount / AmountSum * 100, "##,##0.00") & "%</td>"
                        outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GroupTotalRetail, "##,##0.00") & "</td>"
                        outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GroupTotalRetail / TotalRetailValue * 100, "##,##0.00") & "%</td>"
                        outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GroupTotalDiscount, "##,##0.00") & "</td>"
                        outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GroupTotalSale, "##,##0.00") & "</td>"
                        outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GroupTotalSale / TotalSalesValue * 100, "##,##0.00") & "%</td>"
                        outputString &= "<td></td>"
                        outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GroupTotalCost, "##,##0.00") & "</td>"
                        outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GroupTotalCost * 100 / GroupTotalSale, "##,##0.00") & "%</td>"
                        outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GroupTotalSale - GroupTotalCost, "##,##0.00") & "</td>"
                        outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format((GroupTotalSale - GroupTotalCost) * 100 / GroupTotalSale, "##,##0.00") & "%</td>"
                        outputString &= "<td></td></tr>"
                    End If
                    GroupTotalDiscount = 0
                    GroupSoldAmount = 0
                    GroupTotalSale = 0
                    GroupTotalRetail = 0
                    GroupTotalCost = 0
                End If

                ' Every break opens a header spanning all 17 columns that names the group and
                ' department. Line numbering and the department totals restart here.
                outputString += "<tr><td colspan=""17"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + dtTable.Rows(i).Item("ProductGroupName") + " :: " + dtTable.Rows(i).Item("ProductDeptName") + "</td></tr>"
                linecount = 1
                DeptSoldAmount = 0
                DeptTotalDiscount = 0
                DeptTotalSale = 0
                DeptTotalRetail = 0
                DeptTotalCost = 0
            End If

            ' Per-product sale and cost are cleared so that a row without SalePrice or cost
            ' computes its profit from zeros, not from the previous product's values.
            ProductTotalSale = 0
            ProductTotalCostAmount = 0

            outputString &= "<tr bgColor=""" & tmpBGColor & """>"

            ' Line number within the current department, e.g. "1)" for the first product after a
            ' header.
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & linecount.ToString & ")</td>"

            If Not IsDBNull(dtTable.Rows(i).Item("ProductCode")) Then
                outputString += "<td align=""left"" class=""" & HeaderClass & """>" & dtTable.Rows(i).Item("ProductCode") & "</td>"
            Else
                outputString &= "<td align=""left"" class=""" & HeaderClass & """>-</td>"
            End If

            ' Products with a negative set type get ** after their name. When ProductName is
            ' DBNull, OtherFoodName is shown without the marker.
            If dtTable.Rows(i).Item("ProductSettype") < 0 Then
                AdditionalInfor = "**"
            Else
                AdditionalInfor = ""
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("ProductName")) Then
                outputString += "<td align=""left"" class=""" & HeaderClass & """>" & dtTable.Rows(i).Item("ProductName") + AdditionalInfor & "</td>"
            ElseIf Not IsDBNull(dtTable.Rows(i).Item("OtherFoodName")) Then
                outputString += "<td align=""left"" class=""" & HeaderClass & """>" & dtTable.Rows(i).Item("OtherFoodName") & "</td>"
            Else
                outputString &= "<td align=""left"" class=""" & HeaderClass & """>-</td>"
            End If

            ' Unit retail price is total retail divided by amount, e.g. 300.00 / 4 = 75.00. A zero
            ' or missing amount shows - instead of dividing.
            If Not IsDBNull(dtTable.Rows(i).Item("Amount")) And Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then

                If dtTable.Rows(i).Item("Amount") <> 0 Then
                    outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(dtTable.Rows(i).Item("TotalRetailPrice") / dtTable.Rows(i).Item("Amount"), "##,##0.00") & "</td>"
                Else
                    outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & "-" & "</td>"
                End If
            Else
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & "-" & "</td>"
            End If

            ' Amount share is this row's quantity over AmountSum from the first pass: 4 of 40
            ' units gives 10.00%.
            If Not IsDBNull(dtTable.Rows(i).Item("Amount")) Then
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(dtTable.Rows(i).Item("Amount"), "##,##0.0") & "</td>"
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(dtTable.Rows(i).Item("Amount") / AmountSum * 100, "##,##0.00") & "%</td>"
                DeptSoldAmount += dtTable.Rows(i).Item("Amount")
                GrandSoldAmount += dtTable.Rows(i).Item("Amount")
            Else
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & "-" & "</td>"
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & "-" & "</td>"
            End If

            ' Retail share is measured against TotalRetailValue from the first pass, and the row
            ' adds to both the department and grand retail totals.
            If Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then
                DeptTotalRetail += dtTable.Rows(i).Item("TotalRetailPrice")
                GrandTotalRetail += dtTable.Rows(i).Item("TotalRetailPrice")
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(dtTable.Rows(i).Item("TotalRetailPrice"), "##,##0.00") & "</td>"
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(dtTable.Rows(i).Item("TotalRetailPrice") / TotalRetailValue * 100, "##,##0.00") & "%</td>"
            Else
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & "0.00" & "</td>"
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & "0.00%" & "</td>"
            End If

            ' Each non-DBNull discount column is added to ItemDiscount and to its tmpArray slot.
            ItemDiscount = 0
            If Not IsDBNull(dtTable.Rows(i).Item("MemberDiscount")) Then
                ItemDiscount += dtTable.Rows(i).Item("MemberDiscount")
                tmpArray(2) = tmpArray(2) + dtTable.Rows(i).Item("MemberDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("StaffDiscount")) Then
                ItemDiscount += dtTable.Rows(i).Item("StaffDiscount")
                tmpArray(3) = tmpArray(3) + dtTable.Rows(i).Item("StaffDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("CouponDiscount")) Then
                ItemDiscount += dtTable.Rows(i).Item("CouponDiscount")
                tmpArray(4) = tmpArray(4) + dtTable.Rows(i).Item("CouponDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("OtherPercentDiscount")) Then
                ItemDiscount += dtTable.Rows(i).Item("OtherPercentDiscount")
                tmpArray(6) = tmpArray(6) + dtTable.Rows(i).Item("OtherPercentDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("EachProductOtherDiscount")) Then
                ItemDiscount += dtTable.Rows(i).Item("EachProductOtherDiscount")
                tmpArray(6) = tmpArray(6) + dtTable.Rows(i).Item("EachProductOtherDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("VoucherDiscount")) Then
                ItemDiscount += dtTable.Rows(i).Item("VoucherDiscount")
                tmpArray(5) = tmpArray(5) + dtTable.Rows(i).Item("VoucherDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("PricePromotionDiscount")) Then
                ItemDiscount += dtTable.Rows(i).Item("PricePromotionDiscount")
                tmpArray(1) = tmpArray(1) + dtTable.Rows(i).Item("PricePromotionDiscount")
            End If

            ' The discount that is shown and accumulated is retail minus net sale, e.g. 300.00 −
            ' 255.00 = 45.00. This assignment replaces the column sum built above, whose parts
            ' remain only in tmpArray.
            ItemDiscount = dtTable.Rows(i).Item("TotalRetailPrice") - dtTable.Rows(i).Item("SalePrice")

            DeptTotalDiscount += ItemDiscount
            GrandTotalDiscount += ItemDiscount

            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(ItemDiscount, "##,##0.00") & "</td>"

            ' Sale share is this row's net sale over TotalSalesValue. ProductTotalSale keeps the
            ' value for the profit cells at the end of the row.
            If Not IsDBNull(dtTable.Rows(i).Item("SalePrice")) Then
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(dtTable.Rows(i).Item("SalePrice"), "##,##0.00") & "</td>"
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(dtTable.Rows(i).Item("SalePrice") * 100 / TotalSalesValue, "##,##0.00") & "%</td>"
                DeptTotalSale += dtTable.Rows(i).Item("SalePrice")
                GrandTotalSale += dtTable.Rows(i).Item("SalePrice")
                ProductTotalSale = dtTable.Rows(i).Item("SalePrice")
            Else
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & "0.00" & "</td>"
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & "-" & "</td>"
            End If

            ' VATType 0 prints N, 1 prints V, and any other value prints E.
            If dtTable.Rows(i).Item("VATType") = 0 Then
                strVATType = "N"
            ElseIf dtTable.Rows(i).Item("VATType") = 1 Then
                strVATType = "V"
            Else
                strVATType = "E"
            End If

            ' With CostingType -1 the cost cells show CostPerUnit and CostPerUnit × Amount.
            ' Otherwise, set types 6 and 7 hold the line total in CostPerUnit, so their unit cost
            ' is CostPerUnit divided by Amount and their total links to productflexible_details.
            ' Other products link their unit cost to product_details and show unit × amount as
            ' plain text.
            If Not IsDBNull(dtTable.Rows(i).Item("CostPerUnit")) Then

                If CostingType = -1 Then
                    outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(dtTable.Rows(i).Item("CostPerUnit"), "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(dtTable.Rows(i).Item("CostPerUnit") * dtTable.Rows(i).Item("Amount"), "##,##0.00") & "</td>"
                Else
                    If dtTable.Rows(i).Item("ProductSetType") = 6 Or dtTable.Rows(i).Item("ProductSetType") = 7 Then
                        outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(dtTable.Rows(i).Item("CostPerUnit") / dtTable.Rows(i).Item("Amount"), "##,##0.00") & "</td>"
                    Else
                        ' The pop-up links pass ProductID, the month and year, the dates escaped
                        ' with Uri.EscapeDataString (Nothing becomes empty), ShopID as
                        ' ProductLevelID, and the set type.
                        outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & "<a class=""" & HeaderClass & """ href=""JavaScript: newWindow = window.open('../Inventory/product_details.aspx?ProductID=" & dtTable.Rows(i).Item("ProductID").ToString & "&PMonthYearDate_Month=" & SelMonth.ToString & "&PMonthYearDate_Year=" & SelYear.ToString & "&StartDate=" & Uri.EscapeDataString(If(StartDate, "")) & "&EndDate=" & Uri.EscapeDataString(If(EndDate, "")) & "&ProductLevelID=" & ShopID.ToString & "&ProductSetType=" & dtTable.Rows(i).Item("ProductSetType").ToString & "&DisplayForProductCost=1', '', 'width=1000,height=700,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()""" & ">" & Format(dtTable.Rows(i).Item("CostPerUnit"), "##,##0.00") & "</a></td>"
                    End If
                    If dtTable.Rows(i).Item("ProductSetType") = 6 Or dtTable.Rows(i).Item("ProductSetType") = 7 Then
                        outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & "<a class=""" & HeaderClass & """ href=""JavaScript: newWindow = window.open('../Inventory/productflexible_details.aspx?ProductID=" & dtTable.Rows(i).Item("ProductID").ToString & "&PMonthYearDate_Month=" & SelMonth.ToString & "&PMonthYearDate_Year=" & SelYear.ToString & "&StartDate=" & Uri.EscapeDataString(If(StartDate, "")) & "&EndDate=" & Uri.EscapeDataString(If(EndDate, "")) & "&ProductLevelID=" & ShopID.ToString & "&ProductSetType=" & dtTable.Rows(i).Item("ProductSetType").ToString & "&ExpandReceipt=0', '', 'width=1000,height=700,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()""" & ">" & Format(dtTable.Rows(i).Item("CostPerUnit"), "##,##0.00") & "</a></td>"
                    Else
                        outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(dtTable.Rows(i).Item("CostPerUnit") * dtTable.Rows(i).Item("Amount"), "##,##0.00") & "</td>"
                    End If
                End If

                ' Cost percentage is line cost over net sale, e.g. 50.00 × 100 / 250.00 = 20.00%.
                ' A zero or missing sale shows -.
                If Not IsDBNull(dtTable.Rows(i).Item("SalePrice")) Then
                    If dtTable.Rows(i).Item("SalePrice") <> 0 Then
                        If (dtTable.Rows(i).Item("ProductSetType") = 6 Or dtTable.Rows(i).Item("ProductSetType") = 7) And Not (CostingType = -1) Then
                            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(dtTable.Rows(i).Item("CostPerUnit") * 100 / dtTable.Rows(i).Item("SalePrice"), "##,##0.00") & "%</td>"
                        Else
                            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(dtTable.Rows(i).Item("CostPerUnit") * dtTable.Rows(i).Item("Amount") * 100 / dtTable.Rows(i).Item("SalePrice"), "##,##0.00") & "%</td>"
                        End If
                    Else
                        outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & "-" & "</td>"
                    End If
                Else
                    outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & "-" & "</td>"
                End If
                ' Adds the line cost to the department and group by the same rule as the first
                ' pass, so the department, group and grand cost figures agree.
                If (dtTable.Rows(i).Item("ProductSetType") = 6 Or dtTable.Rows(i).Item("ProductSetType") = 7) And Not (CostingType = -1) Then
                    DeptTotalCost += dtTable.Rows(i).Item("CostPerUnit")
                    GroupTotalCost += dtTable.Rows(i).Item("CostPerUnit")
                    ProductTotalCostAmount = dtTable.Rows(i).Item("CostPerUnit")
                Else
                    DeptTotalCost += dtTable.Rows(i).Item("CostPerUnit") * dtTable.Rows(i).Item("Amount")
                    GroupTotalCost += dtTable.Rows(i).Item("CostPerUnit") * dtTable.Rows(i).Item("Amount")
                    ProductTotalCostAmount = dtTable.Rows(i).Item("CostPerUnit") * dtTable.Rows(i).Item("Amount")
                End If
            Else
                ' With no cost, three 0.00 cells keep the column count. ProductTotalCostAmount
                ' stays 0, so profit equals the full sale.
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & "0.00" & "</td>"
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & "0.00" & "</td>"
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & "0.00" & "</td>"
            End If

            ' Profit and margin use this row's values only: a sale of 250.00 with a cost of 50.00
            ' gives 200.00 and 80.00%. Margin shows - when the sale is zero.
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(ProductTotalSale - ProductTotalCostAmount, "##,##0.00") & "</td>"

            If ProductTotalSale <> 0 Then
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(((ProductTotalSale - ProductTotalCostAmount) * 100) / ProductTotalSale, "##,##0.00") & "%</td>"
            Else
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & "-" & "</td>"
            End If

            outputString &= "<td align=""center"" class=""" & HeaderClass & """>" & strVATType & "</td>"

            outputString &= "</tr>"

            linecount = linecount + 1

            ' The codes saved here are what the next row compares against to detect a break.
            If Not IsDBNull(dtTable.Rows(i).Item("ProductGroupCode")) Then
                strProductGroupCodeControl = dtTable.Rows(i).Item("ProductGroupCode")
            Else
                strProductGroupCodeControl = ""
            End If
            If Not IsDBNull(dtTable.Rows(i).Item("ProductDeptCode")) Then
                strProductDeptCodeControl = dtTable.Rows(i).Item("ProductDeptCode")
            Else
                strProductDeptCodeControl = ""
            End If
        Next

        ' After the For loop, i equals Rows.Count, so i - 1 is the last row, whose department and
        ' group are still open. None of the closing rows are written for an empty table.
        If dtTable.Rows.Count > 0 Then
            outputString &= "<tr bgColor=""" & tmpBGColor & """>"
            outputString += "<td colspan=""4"" align=""right"" class=""" + HeaderClass + """>" + "Summary for " + dtTable.Rows(i - 1).Item("ProductDeptName") + "</td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptSoldAmount, "##,##0.0") & "</td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptSoldAmount / AmountSum * 100, "##,##0.00") & "%</td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptTotalRetail, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptTotalRetail / TotalRetailValue * 100, "##,##0.00") & "%</td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptTotalDiscount, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptTotalSale, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptTotalSale / TotalSalesValue * 100, "##,##0.00") & "%</td>"
            outputString &= "<td></td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptTotalCost, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptTotalCost * 100 / DeptTotalSale, "##,##0.00") & "%</td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(DeptTotalSale - DeptTotalCost, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format((DeptTotalSale - DeptTotalCost) * 100 / DeptTotalSale, "##,##0.00") & "%</td>"
            outputString &= "<td></td></tr>"
            ' The last department was never rolled into the group totals, so its amount, retail,
            ' discount and sale are added here. GroupTotalCost already includes that department
            ' through the per-product additions.
            If dtTable.Rows.Count > 0 Then
                outputString &= "<tr bgColor=""" & GrayBGColor & """>"
                'SubTotal Section
                outputString += "<td colspan=""4"" align=""right"" class=""" + HeaderClass + """>" + "Summary for " + dtTable.Rows(i - 1).Item("ProductGroupName") + " group</td>"
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GroupSoldAmount + DeptSoldAmount, "##,##0.0") & "</td>"
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format((GroupSoldAmount + DeptSoldAmount) / AmountSum * 100, "##,##0.00") & "%</td>"
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GroupTotalRetail + DeptTotalRetail, "##,##0.00") & "</td>"
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format((GroupTotalRetail + DeptTotalRetail) / TotalRetailValue * 100, "##,##0.00") & "%</td>"
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GroupTotalDiscount + DeptTotalDiscount, "##,##0.00") & "</td>"
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GroupTotalSale + DeptTotalSale, "##,##0.00") & "</td>"
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format((GroupTotalSale + DeptTotalSale) / TotalSalesValue * 100, "##,##0.00") & "%</td>"
                outputString &= "<td></td>"
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GroupTotalCost, "##,##0.00") & "</td>"
                ' The final group's cost and margin percentages divide by group plus
                ' last-department sale, which matches the combined sale cell.
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format((GroupTotalCost) * 100 / (GroupTotalSale + DeptTotalSale), "##,##0.00") & "%</td>"
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GroupTotalSale + DeptTotalSale - GroupTotalCost, "##,##0.00") & "</td>"
                outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format((GroupTotalSale + DeptTotalSale - GroupTotalCost) * 100 / (GroupTotalSale + DeptTotalSale), "##,##0.00") & "%</td>"
                outputString &= "<td></td></tr>"
            End If

            ' Grand cost uses TotalCost from the first pass rather than a sum of the department
            ' figures; both follow the same costing rule.
            outputString &= "<tr bgColor=""" & tmpBGColor & """>"
            outputString &= "<td colspan=""4"" align=""right"" class=""" & HeaderClass & """>" & "Grand Total" & "</td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GrandSoldAmount, "##,##0.0") & "</td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GrandSoldAmount / AmountSum * 100, "##,##0.00") & "%</td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GrandTotalRetail, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GrandTotalRetail / TotalRetailValue * 100, "##,##0.00") & "%</td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GrandTotalDiscount, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GrandTotalSale, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GrandTotalSale / TotalSalesValue * 100, "##,##0.00") & "%</td>"
            outputString &= "<td></td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(TotalCost, "##,##0.00") & "</td>"
            ' Grand cost and margin percentages divide by GrandTotalSale, the sum of every row's
            ' net sale.
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(TotalCost * 100 / GrandTotalSale, "##,##0.00") & "%</td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format(GrandTotalSale - TotalCost, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & HeaderClass & """>" & Format((GrandTotalSale - TotalCost) * 100 / GrandTotalSale, "##,##0.00") & "%</td>"
            outputString &= "<td></td></tr>"
        End If

        ' This method writes no opening <table> tag, so the rows it appends need one placed before
        ' them.
        outputString &= "</table>"

        ' grandTotal receives the summed net SalePrice of all rows.
        grandTotal = GrandTotalSale
        Return outputNewString

    End Function
End Class
