' Builds the HTML body of a cost report that groups department rows under their product group and
' shows each row's sales, discount, cost and profit. A first pass over the data table sums
' quantity, net sales, retail value and cost for the whole report; these sums are the denominators
' for every percentage column. A second pass writes one 16-cell row per data row. Whenever the
' group code changes, it writes a subtotal row for the group just finished and a header row for
' the new group. After the loop it writes the last group's subtotal and a grand total row. Results
' come back through the ByRef outputString and grandTotal, while the function itself returns an
' empty string.
Imports MySql.Data.MySqlClient
Imports BackOfficeClass
Imports POSDBSQLFront
Imports POSMySQL
Imports pRoMiSeUtil

Partial Public Class CostClass
#Region "Cost Report by Product and Dept"
    ''' <summary>
    ''' Rows must be sorted by product group code for the grouping to work. Each row is expected to
    ''' carry the columns Amount, SalePrice, TotalRetailPrice, TotalCost, the group and department
    ''' code and name fields, and the seven discount columns read below.
    ''' </summary>
    Function SaleCostReportByProductDeptOutput(ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByVal ShowSummary As Boolean, _
    ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, _
    ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, _
    ByVal objCnn As MySqlConnection) As String
        ' Clearing the ByRef string first means anything the caller passed in is discarded. The
        ' method never writes an opening table tag or a column header row.
        outputString = ""
        Dim strTempProductGroupCode As String = ""
        Dim strEachProductDeptGroup As String
        Dim TempProductDeptCode As String
        Dim TempProductGroupCode As String
        Dim strBG As String
        Dim objUserCls As BackOfficeClass.Configuration.CPreferences

        Dim ProductDiscount As Double
        Dim curPGD_TotalPriceWithVAT As Double
        Dim curPGD_TotalPriceWithoutVAT As Double
        Dim TempCurPrice_WithVAT As Double
        Dim TotalCalcDiscount As Double
        Dim DiscountedPrice As Double

        Dim curPGD_TotalCostWithVAT As Double
        Dim curPGD_TotalCostPrice As Double
        Dim i As Integer
        Dim dtPropertyTable As DataTable
        Dim tempGrayBGColor As String
        Dim curPGD_PriceShopWithVAT As Double

        Dim GroupTotalRetail As Double
        Dim iRunningNum As Integer
        Dim subTotalPriceShopWithVAT As Double
        Dim totalCostPrice As Double
        Dim GroupSoldAmount As Double
        Dim subTotalAmount As Double
        Dim subTotalDiscountAmount As Double
        Dim subTotalTotalPriceWithVAT As Double
        Dim totalAmount As Double
        Dim totalNumAmount As Double
        Dim totalRetailAmount As Double
        Dim totalDiscountAmount As Double
        Dim totalPriceShopWithVAT As Double
        Dim UnitPrice As Double
        Dim VATValue As Double
        Dim ProfitMarginCalculated As Double
        Dim SubtotalSalePriceWithVAT As Double
        Dim MemberDiscount As Double
        Dim StaffDiscount As Double
        Dim CouponDiscount As Double
        Dim VoucherDiscount As Double
        Dim OtherPercentDiscount As Double
        Dim PromotionDiscount As Double
        Dim SubtotalEachProductOtherDiscount As Double
        Dim SubtotalSalePriceWithoutVAT As Double
        Dim SubtotalTotalCostWithVAT As Double
        Dim subTotalProdCost As Double
        Dim ProfitMarginImpact As Double
        Dim revenueMarginImpact As Double
        Dim subTotalProfitMarginCalculated As Double
        Dim GroupTotalCost As Double
        Dim dProdCost As Double

        GroupTotalRetail = 0
        curPGD_PriceShopWithVAT = 0
        SubtotalEachProductOtherDiscount = 0
        revenueMarginImpact = 0
        subTotalProfitMarginCalculated = 0
        subTotalPriceShopWithVAT = 0
        ProfitMarginImpact = 0
        GroupSoldAmount = 0
        totalRetailAmount = 0
        DiscountedPrice = 0
        totalDiscountAmount = 0
        VATValue = 0
        curPGD_TotalPriceWithVAT = 0
        totalPriceShopWithVAT = 0
        ProductDiscount = 0
        totalNumAmount = 0
        curPGD_TotalPriceWithoutVAT = 0
        curPGD_TotalCostPrice = 0
        MemberDiscount = 0
        StaffDiscount = 0
        CouponDiscount = 0
        VoucherDiscount = 0
        OtherPercentDiscount = 0
        PromotionDiscount = 0
        subTotalAmount = 0
        UnitPrice = 0
        subTotalDiscountAmount = 0
        ProfitMarginCalculated = 0
        SubtotalSalePriceWithVAT = 0
        subTotalTotalPriceWithVAT = 0
        SubtotalSalePriceWithoutVAT = 0
        SubtotalTotalCostWithVAT = 0
        totalAmount = 0
        TempCurPrice_WithVAT = 0
        dProdCost = 0
        ' The array runs over indexes 0 to 7 but is filled only at indexes 1 to 6. It is never
        ' reset, so it sums discounts across every row of the report, not per group.
        Dim ArrTempOtherDiscount(7) As Double
        curPGD_TotalCostWithVAT = 0
        ' strBG is a background colour fixed to white for every row. tempGrayBGColor, despite its
        ' name, holds a CSS class name that every cell uses.
        strBG = "white"
        objUserCls = New BackOfficeClass.Configuration.CPreferences
        GroupTotalCost = 0
        totalCostPrice = 0
        subTotalProdCost = 0

        dtPropertyTable = objUserCls.PropertyInfo(1, objCnn)
        tempGrayBGColor = "smallText"
        iRunningNum = 1

        Dim summaryCount As Double
        Dim summaryAmount As Double = 0
        Dim summaryRetailPrice As Double = 0
        summaryCount = 0
        ' First pass: it sums only non-null values of each column, giving report-wide totals.
        ' Every later percentage divides by these, so a row's share is taken against the whole
        ' report and not against its group.
        For i = 0 To dtTable.Rows.Count - 1
            If Not IsDBNull(dtTable.Rows(i).Item("Amount")) Then summaryCount += dtTable.Rows(i).Item("Amount")
            If Not IsDBNull(dtTable.Rows(i).Item("SalePrice")) Then summaryAmount += dtTable.Rows(i).Item("SalePrice")
            If Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then summaryRetailPrice += dtTable.Rows(i).Item("TotalRetailPrice")
            If Not IsDBNull(dtTable.Rows(i).Item("TotalCost")) Then
                totalCostPrice += dtTable.Rows(i).Item("TotalCost")
            End If
        Next

        strEachProductDeptGroup = ""
        ' Second pass: it writes rows and keeps group subtotals. strEachProductDeptGroup holds the
        ' previous row's group code, with null mapped to "", so rows whose code is null or empty
        ' fall into one group.
        For i = 0 To dtTable.Rows.Count - 1
            If Not IsDBNull(dtTable.Rows(i).Item("ProductGroupCode")) Then
                TempProductGroupCode = dtTable.Rows(i).Item("ProductGroupCode")
            Else
                TempProductGroupCode = ""
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("ProductDeptCode")) Then
                TempProductDeptCode = dtTable.Rows(i).Item("ProductDeptCode")
            Else
                TempProductDeptCode = ""
            End If

            ' Groups are found by comparing each row's group code with the previous row's, so
            ' rows must arrive sorted by group. If one group's rows are split apart, that
            ' group gets two headers and two subtotals. The first row always gets a header,
            ' even when its group code is null or empty.
            If (strEachProductDeptGroup <> TempProductGroupCode) Or i = 0 Then
                ' A subtotal row is written only when a group is closing. At i = 0 no group is
                ' open yet, so only the header is written.
                If (i <> 0) Then
                    outputString &= "<tr bgColor=""" & strBG & """>"
                    ' The closing group's name comes from the previous row, i - 1, because row i
                    ' already belongs to the new group.
                    outputString += "<td colspan=""4"" align=""right"" class=""" + tempGrayBGColor + """>Summary for " + dtTable.Rows(i - 1).Item("ProductGroupName") + "</td>"
                    outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(GroupSoldAmount, "##,##0.0") & "</td>"
                    ' These are Double divisions, so a zero report total gives Infinity or NaN
                    ' here rather than raising an exception. For example, a group that sold 30 of
                    ' 120 units in total shows 25.00%.
                    outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(GroupSoldAmount / summaryCount * 100, "##,##0.00") & "%</td>"
                    outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(GroupTotalRetail, "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(GroupTotalRetail / summaryRetailPrice * 100, "##,##0.00") & "%</td>"
                    outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(SubtotalEachProductOtherDiscount, "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(subTotalPriceShopWithVAT, "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(subTotalPriceShopWithVAT / summaryAmount * 100, "##,##0.00") & "%</td>"
                    outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(GroupTotalCost, "##,##0.00") & "</td>"
                    ' The group's cost and profit percentages divide by the group's own net sales,
                    ' subTotalPriceShopWithVAT, not by a report-wide total.
                    outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(GroupTotalCost * 100 / subTotalPriceShopWithVAT, "##,##0.00") & "%</td>"
                    outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(subTotalPriceShopWithVAT - GroupTotalCost, "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format((subTotalPriceShopWithVAT - GroupTotalCost) * 100 / subTotalPriceShopWithVAT, "##,##0.00") & "%</td>"
                    outputString &= "<td></td></tr>"

                    ' These running totals grow only when a group closes inside the loop. The
                    ' grand total row below reads the per-row running sums instead.
                    totalDiscountAmount += SubtotalEachProductOtherDiscount
                    totalNumAmount += GroupSoldAmount

                    totalPriceShopWithVAT += subTotalPriceShopWithVAT
                    totalRetailAmount += GroupTotalRetail
                End If

                ' The header spans 16 columns, the same count as each detail row and each summary
                ' row. Adding or removing a cell in any row type needs the matching change in the
                ' others.
                outputString += "<tr><td colspan=""16"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + dtTable.Rows(i).Item("ProductGroupName") + "</td></tr>"
                ' The row number and all group subtotals restart for the new group, so numbering
                ' runs 1, 2, 3 within each group.
                iRunningNum = 1
                GroupSoldAmount = 0
                SubtotalEachProductOtherDiscount = 0
                subTotalPriceShopWithVAT = 0
                GroupTotalRetail = 0
                GroupTotalCost = 0
            End If

            ' These are reset for every row so that a null SalePrice or TotalCost does not carry
            ' the previous row's value into this row's profit cells.
            TempCurPrice_WithVAT = 0
            dProdCost = 0

            outputString &= "<tr bgColor=""" & strBG & """>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & iRunningNum.ToString & ")</td>"

            If Not IsDBNull(dtTable.Rows(i).Item("ProductDeptCode")) Then
                outputString += "<td align=""left"" class=""" & tempGrayBGColor & """>" & dtTable.Rows(i).Item("ProductDeptCode") & "</td>"
            Else
                outputString &= "<td align=""left"" class=""" & tempGrayBGColor & """>-</td>"
            End If

            outputString += "<td align=""left"" class=""" & tempGrayBGColor & """>" & dtTable.Rows(i).Item("ProductDeptName") & "</td>"

            'per item avg Retail Price
            If Not IsDBNull(dtTable.Rows(i).Item("Amount")) And Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then
                ' The average unit retail price is TotalRetailPrice divided by Amount. For
                ' example, 250 over 10 units shows 25.00. A zero or null quantity shows "-", which
                ' avoids the division.
                If dtTable.Rows(i).Item("Amount") <> 0 Then
                    outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(dtTable.Rows(i).Item("TotalRetailPrice") / dtTable.Rows(i).Item("Amount"), "##,##0.00") & "</td>"
                Else
                    outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>-</td>"
                End If
            Else
                outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>-</td>"
            End If

            'Amount & Percentage by Amount
            If Not IsDBNull(dtTable.Rows(i).Item("Amount")) Then
                outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(dtTable.Rows(i).Item("Amount"), "##,##0.0") & "</td>"
                ' The quantity share is taken against the report-wide quantity, so 5 of 200 units
                ' shows 2.50%.
                outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format((dtTable.Rows(i).Item("Amount") / summaryCount) * 100, "##,##0.00") & "%</td>"
                GroupSoldAmount += dtTable.Rows(i).Item("Amount")
                totalAmount += dtTable.Rows(i).Item("Amount")
            Else
                outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>-</td>"
                outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>-</td>"
            End If

            'per item total sale price before discount
            If Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then
                ' GroupTotalRetail is the group's retail subtotal. subTotalAmount keeps running
                ' across groups for the grand total.
                GroupTotalRetail += dtTable.Rows(i).Item("TotalRetailPrice")
                subTotalAmount += dtTable.Rows(i).Item("TotalRetailPrice")
                outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(dtTable.Rows(i).Item("TotalRetailPrice"), "##,##0.00") & "</td>"
                outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format((dtTable.Rows(i).Item("TotalRetailPrice") / summaryRetailPrice) * 100, "##,##0.00") & "%</td>"
            Else
                outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>0.00</td>"
                outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>0.00%</td>"
            End If

            ' Each non-null discount column is added to a per-row total and to one slot of
            ' ArrTempOtherDiscount. The slots are: 1 price promotion, 2 member, 3 staff, 4 coupon,
            ' 5 voucher and 6 the other discounts.
            TotalCalcDiscount = 0
            If Not IsDBNull(dtTable.Rows(i).Item("MemberDiscount")) Then
                TotalCalcDiscount += dtTable.Rows(i).Item("MemberDiscount")
                ArrTempOtherDiscount(2) += dtTable.Rows(i).Item("MemberDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("StaffDiscount")) Then
                TotalCalcDiscount += dtTable.Rows(i).Item("StaffDiscount")
                ArrTempOtherDiscount(3) += dtTable.Rows(i).Item("StaffDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("CouponDiscount")) Then
                TotalCalcDiscount += dtTable.Rows(i).Item("CouponDiscount")
                ArrTempOtherDiscount(4) += dtTable.Rows(i).Item("CouponDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("OtherPercentDiscount")) Then
                TotalCalcDiscount += dtTable.Rows(i).Item("OtherPercentDiscount")
                ' OtherPercentDiscount and EachProductOtherDiscount below both go into slot 6, so
                ' that slot holds their combined sum.
                ArrTempOtherDiscount(6) += dtTable.Rows(i).Item("OtherPercentDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("EachProductOtherDiscount")) Then
                TotalCalcDiscount += dtTable.Rows(i).Item("EachProductOtherDiscount")
                ArrTempOtherDiscount(6) += dtTable.Rows(i).Item("EachProductOtherDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("VoucherDiscount")) Then
                TotalCalcDiscount += dtTable.Rows(i).Item("VoucherDiscount")
                ArrTempOtherDiscount(5) += dtTable.Rows(i).Item("VoucherDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("PricePromotionDiscount")) Then
                TotalCalcDiscount += dtTable.Rows(i).Item("PricePromotionDiscount")
                ArrTempOtherDiscount(1) += dtTable.Rows(i).Item("PricePromotionDiscount")
            End If
            ' The discount shown is always TotalRetailPrice minus SalePrice. This assignment
            ' overwrites the component sums built just above, so those sums only reach
            ' ArrTempOtherDiscount. For example, retail 120 and sale 100 show a discount of
            ' 20, whatever the individual discount columns hold. A missing price counts as 0,
            ' as its cell shows.
            If Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then TotalCalcDiscount = dtTable.Rows(i).Item("TotalRetailPrice") Else TotalCalcDiscount = 0
            If Not IsDBNull(dtTable.Rows(i).Item("SalePrice")) Then TotalCalcDiscount -= dtTable.Rows(i).Item("SalePrice")

            ' The displayed discount, retail minus sale, goes both into the group subtotal and
            ' into the report-wide sum that the grand total row shows.
            SubtotalEachProductOtherDiscount += TotalCalcDiscount
            subTotalDiscountAmount += TotalCalcDiscount

            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(TotalCalcDiscount, "##,##0.00") & "</td>"

            'per item total sale price after discount
            If Not IsDBNull(dtTable.Rows(i).Item("SalePrice")) Then
                outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(dtTable.Rows(i).Item("SalePrice"), "##,##0.00") & "</td>"
                outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format((dtTable.Rows(i).Item("SalePrice") * 100) / summaryAmount, "##,##0.00") & "%</td>"
                ' Net sales are added both to the group subtotal and to the report total. The
                ' report total later becomes grandTotal.
                subTotalPriceShopWithVAT += dtTable.Rows(i).Item("SalePrice")
                subTotalTotalPriceWithVAT += dtTable.Rows(i).Item("SalePrice")
                ' TempCurPrice_WithVAT keeps this row's net sales for the profit cells. It stays 0
                ' when SalePrice is null.
                TempCurPrice_WithVAT = dtTable.Rows(i).Item("SalePrice")
            Else
                outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>0.00</td>"
                outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>-</td>"
            End If

            'per item total costing & % by costing
            Dim bProfitMargin As String
            ' bProfitMargin is never assigned anything but "", so the row's last cell is always
            ' written empty.
            bProfitMargin = ""
            If Not IsDBNull(dtTable.Rows(i).Item("TotalCost")) Then
                outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(dtTable.Rows(i).Item("TotalCost"), "##,##0.00") & "</td>"
                If Not IsDBNull(dtTable.Rows(i).Item("SalePrice")) Then
                    If dtTable.Rows(i).Item("SalePrice") <> 0 Then
                        ' Cost is shown as a share of the row's net sales. For example, cost 45 on
                        ' sales 60 shows 75.00%. A null or zero sale price shows "-".
                        outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(dtTable.Rows(i).Item("TotalCost") * 100 / dtTable.Rows(i).Item("SalePrice"), "##,##0.00") & "%</td>"
                    Else
                        outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>-</td>"
                    End If
                Else
                    outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>-</td>"
                End If

                ' The subtotal row shows GroupTotalCost as cost, then cost as a share of net
                ' sales, then net sales minus it as profit, then profit as a share of net
                ' sales. For example, sales 100 and cost 60 give 60.00%, 40.00 and 40.00%.
                GroupTotalCost += dtTable.Rows(i).Item("TotalCost")
                subTotalProdCost += dtTable.Rows(i).Item("TotalCost")
                dProdCost = dtTable.Rows(i).Item("TotalCost")
            Else
                ' A null cost writes 0.00 in both cost cells. Unlike elsewhere, the second cell
                ' has no percent sign. dProdCost stays 0, so the whole sale counts as profit.
                outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>0.00</td>"
                outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>0.00</td>"
            End If
            ' Profit is net sales minus cost. For example, sales 80 and cost 50 give 30.00 and a
            ' margin of 37.50%. A row with sales 50 and null cost shows 50.00 and 100.00%. A row
            ' with null sales and cost 20 shows -20.00, and its margin shows "-".
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(TempCurPrice_WithVAT - dProdCost, "##,##0.00") & "</td>"
            If TempCurPrice_WithVAT <> 0 Then
                outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(((TempCurPrice_WithVAT - dProdCost) * 100 / TempCurPrice_WithVAT), "##,##0.00") & "%</td>"
            Else
                outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>-</td>"
            End If
            outputString &= "<td align=""center"" class=""" & tempGrayBGColor & """>" & bProfitMargin & "</td>"

            outputString &= "</tr>"
            iRunningNum += 1

            ' The group code is saved after the row is written, so the next iteration compares its
            ' own code with this one.
            If Not IsDBNull(dtTable.Rows(i).Item("ProductGroupCode")) Then
                strEachProductDeptGroup = dtTable.Rows(i).Item("ProductGroupCode")
            Else
                strEachProductDeptGroup = ""
            End If
        Next

        ' With an empty table nothing but the closing tag is written, and grandTotal becomes 0.
        ' Otherwise the last group still needs its subtotal row, because no group change follows
        ' it inside the loop.
        If (dtTable.Rows.Count > 0) Then
            outputString &= "<tr bgColor=""" & strBG & """>"
            ' When the For loop ends, i equals Rows.Count, so Rows(i - 1) is the last row and
            ' names the final group.
            outputString += "<td colspan=""4"" align=""right"" class=""" + tempGrayBGColor + """>Summary for " + dtTable.Rows(i - 1).Item("ProductGroupName") + "</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(GroupSoldAmount, "##,##0.0") & "</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(GroupSoldAmount / summaryCount * 100, "##,##0.00") & "%</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(GroupTotalRetail, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(GroupTotalRetail / summaryRetailPrice * 100, "##,##0.00") & "%</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(SubtotalEachProductOtherDiscount, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(subTotalPriceShopWithVAT, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(subTotalPriceShopWithVAT / summaryAmount * 100, "##,##0.00") & "%</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(GroupTotalCost, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(GroupTotalCost * 100 / subTotalPriceShopWithVAT, "##,##0.00") & "%</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(subTotalPriceShopWithVAT - GroupTotalCost, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format((subTotalPriceShopWithVAT - GroupTotalCost) * 100 / subTotalPriceShopWithVAT, "##,##0.00") & "%</td>"
            outputString &= "<td></td></tr>"

            ' The grand total row uses sums kept row by row across all groups, so it includes the
            ' final group.
            outputString &= "<tr bgColor=""" & strBG & """>"
            outputString &= "<td colspan=""4"" align=""right"" class=""" & tempGrayBGColor & """>Grand Total</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(totalAmount, "##,##0.0") & "</td>"
            ' totalAmount and summaryCount both sum every non-null Amount, so this cell shows
            ' 100.00% whenever the total is nonzero. The retail and sales share cells below work
            ' the same way.
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(totalAmount / summaryCount * 100, "##,##0.00") & "%</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(subTotalAmount, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(subTotalAmount / summaryRetailPrice * 100, "##,##0.00") & "%</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(subTotalDiscountAmount, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(subTotalTotalPriceWithVAT, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(subTotalTotalPriceWithVAT / summaryAmount * 100, "##,##0.00") & "%</td>"
            ' totalCostPrice comes from the first pass and sums the same non-null TotalCost values
            ' as the group subtotals. Its percentage and profit cells divide by total net sales.
            ' For example, sales 1,000 and cost 600 give 60.00%, 400.00 and 40.00%.
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(totalCostPrice, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(totalCostPrice * 100 / subTotalTotalPriceWithVAT, "##,##0.00") & "%</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format(subTotalTotalPriceWithVAT - totalCostPrice, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & tempGrayBGColor & """>" & Format((subTotalTotalPriceWithVAT - totalCostPrice) * 100 / subTotalTotalPriceWithVAT, "##,##0.00") & "%</td>"
            outputString &= "<td></td></tr>"
        End If

        ' Only the closing table tag is added; the rows above carry no enclosing table element of
        ' their own.
        outputString += "</table>"
        ' grandTotal receives the report's total net sales, the sum of every non-null SalePrice.
        grandTotal = subTotalTotalPriceWithVAT

        ' The return value is always an empty string; the report itself comes back in
        ' outputString.
        Return ""
    End Function
#End Region
End Class
