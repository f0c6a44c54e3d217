' Builds an HTML sales-versus-cost report, grouped by product group with one row per department,
' and appends the table rows to outputString. A first pass over dtTable totals units, gross
' amounts and pre-VAT net amounts. Those totals become the denominators for every percentage
' column. A second pass writes a header per group, one row per department, and a subtotal row
' whenever the group ID changes, then a final subtotal and a grand total. Grouping is detected
' only by comparing neighbouring rows, so dtTable must arrive sorted by group. No opening table
' tag is written here, only rows and the closing tag.
Imports MySql.Data.MySqlClient
Imports POSDBSQLFront.evtaRen
Imports BackOfficeClass
Imports veltaRel

Partial Public Class CostClass


    ''' <summary>
    ''' dtTable must contain every column read below (group, department, amount, price, discount,
    ''' package and cost columns); indexing a DataRow by a column name that does not exist throws.
    ''' Sub* variables hold the current group's running sums and Total* variables hold the grand
    ''' sums.
    ''' </summary>
    Public Function GenOutputSaleCostByDept(ByRef outputString As String,
                                               ByRef grandTotal As Double,
                                               ByRef VATTotal As Double,
                                               ByVal ShowSummary As Boolean,
                                               ByVal GrayBGColor As String,
                                               ByVal AdminBGColor As String, _
                                               ByVal dtTable As DataTable,
                                               ByVal PaymentResult As DataTable,
                                               ByVal PayByCreditMoney As DataTable,
                                               ByVal ShopID As Integer,
                                               ByVal StartDate As String,
                                               ByVal EndDate As String,
                                               ByVal objCnn As MySqlConnection) As String

        ' Because outputString is ByRef, clearing it discards whatever the caller passed in, and
        ' the caller reads the finished markup from this argument.
        outputString = ""
        Dim ProductGroup As Integer
        Dim ProductGroupName As String = ""
        Dim ProductDeptName As String

        Dim SoldAmount As Double

        Dim RowColor, TDClass As String
        Dim I, CntProduct, LastProductGroup As Integer
        Dim cPref As BackOfficeClass.Configuration.CPreferences
        Dim PropertyInfo As DataTable

        Dim SubTotalGrossPrice As Double = 0.0
        Dim SubDiscount As Double = 0.0
        Dim SubDiscountAll As Double = 0.0
        Dim SubToProfitBudget As Double = 0.0
        Dim SubToProfitAct As Double = 0.0
        Dim SubToProfitActAll As Double = 0.0
        Dim TransferDiscountAll As Double = 0.0
        Dim SubAmount As Double = 0.0
        Dim TotalService As Double = 0.0
        Dim SubToProfitDiffGroup As Double = 0.0
        Dim TotalMakeGrossPrice As Double = 0.0
        Dim TotalDiscount As Double = 0.0
        Dim TotalDiscountOther As Double = 0.0
        Dim TransferDiscount As Double = 0.0
        Dim gTransferDiscount As Double = 0.0
        Dim TotalPriceBeforeVAT As Double = 0.0
        Dim TotalVATAll As Double = 0.0
        Dim TotalServiceAll As Double = 0.0
        Dim TotalAmount As Double = 0.0
        Dim TotalVAT As Double = 0.0
        Dim SubNetPrice As Double = 0.0
        Dim TotalNetPrice As Double = 0.0
        Dim SubTotalCostPrice As Double = 0.0
        Dim TotalCostPriceAll As Double = 0.0

        Dim SubTotalAmount As Double
        Dim SubDiscountPrice As Double
        Dim SubCouponDiscount As Double
        Dim SubTotalAmountAll As Double
        Dim SubPackagePrice As Double

        ' Grand discount totals by type: index 1 price promotion, 2 member, 3 staff, 4 coupon, 5
        ' voucher and 6 the three "other" discount columns; indexes 0 and 7 are never written.
        Dim TotalDiscountAll() As Double = {0, 0, 0, 0, 0, 0, 0, 0}

        SubTotalAmount = 0
        RowColor = "white"
        cPref = New BackOfficeClass.Configuration.CPreferences
        PropertyInfo = cPref.PropertyInfo(1, objCnn)
        TDClass = "smallText"
        CntProduct = 1

        Dim TotalPriceBeforeVATAll As Double = 0
        Dim UnitsProduct As Double = 0
        Dim TotalAmountAll As Double = 0
        Dim TotalAmountBeforeDeptAll As Double = 0
        Dim PackagePrice As Double = 0
        SubPackagePrice = 0

        ' First pass: computes the whole-report denominators before any row is written, so each
        ' department's percentage is its share of the full report, not of the rows seen so far.
        For I = 0 To dtTable.Rows.Count - 1
            ' Uses the same null checks as the net-amount cell in the second pass. Keep the two in
            ' step, or the net shares will no longer add up to 100%.
            If Not IsDBNull(dtTable.Rows(I)("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(I)("ProductExcludeVAT")) And Not IsDBNull(dtTable.Rows(I)("ServiceChargeVAT")) Then TotalPriceBeforeVATAll += dtTable.Rows(I)("TotalPriceBeforeVAT") + dtTable.Rows(I)("ProductExcludeVAT")
            If Not IsDBNull(dtTable.Rows(I)("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(I)("ProductExcludeVAT")) Then TotalAmountAll += dtTable.Rows(I)("TotalRetailPrice") + dtTable.Rows(I)("ProductExcludeVAT")
            If Not IsDBNull(dtTable.Rows(I)("Amount")) Then UnitsProduct += dtTable.Rows(I)("Amount")
            ' Adds package cost minus package sale price for rows where both are present; for
            ' example, cost 150 and sale price 200 add -50.
            If Not IsDBNull(dtTable.Rows(I)("PackageSalePrice")) And Not IsDBNull(dtTable.Rows(I)("AvgPackageCost")) Then PackagePrice = PackagePrice + dtTable.Rows(I)("AvgPackageCost") - dtTable.Rows(I)("PackageSalePrice")
        Next

        TotalAmountBeforeDeptAll = TotalPriceBeforeVATAll + PackagePrice
        For I = 0 To dtTable.Rows.Count - 1

            ' A null group ID is treated as 0. The first row always gets a header; after it, a
            ' header is written only when this row's group differs from the previous row's.
            If Not IsDBNull(dtTable.Rows(I)("ProductGroupID")) Then
                ProductGroup = dtTable.Rows(I)("ProductGroupID")
            Else
                ProductGroup = 0
            End If
            If LastProductGroup <> ProductGroup Or I = 0 Then
                ' On a group change the subtotal belongs to the previous group, so its label comes
                ' from row I-1. The group accumulators are then zeroed so the new group starts
                ' from nothing, while the grand Total* sums carry on.
                If I <> 0 Then
                    outputString &= "<tr bgColor=""" & RowColor & """>"
                    outputString += "<td colspan=""2"" align=""right"" class=""" + TDClass + """>" + "Total for " + dtTable.Rows(I - 1)("ProductGroupName") + "</td>"
                    outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubAmount, "##,##0.0") & "</td>"
                    ' UnitsProduct, TotalAmountAll, TotalPriceBeforeVATAll and SubNetPrice are
                    ' Doubles, so a zero denominator gives Infinity or NaN instead of an
                    ' exception, and Format prints that value.
                    outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubAmount / UnitsProduct * 100, "##,##0.00") & "%</td>"
                    outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubTotalGrossPrice, "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubTotalGrossPrice / TotalAmountAll * 100, "##,##0.00") & "%</td>"
                    outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubDiscount + SubDiscountAll, "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubNetPrice, "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubNetPrice / TotalPriceBeforeVATAll * 100, "##,##0.00") & "%</td>"
                    outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubTotalCostPrice, "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubNetPrice - SubTotalCostPrice, "##,##0.00") & "</td>"
                    ' The group margin is profit divided by net, e.g. net 2,000 and cost 1,500
                    ' give 25.00%. A department row uses a package-adjusted base instead.
                    outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format((SubNetPrice - SubTotalCostPrice) / SubNetPrice * 100, "##,##0.00") & "%</td>"
                    outputString &= "</tr>"
                    SubDiscount = 0
                    SubDiscountAll = 0
                    SubToProfitBudget = 0
                    SubToProfitAct = 0
                    SubToProfitActAll = 0
                    SubTotalGrossPrice = 0
                    SubAmount = 0
                    TotalService = 0
                    SubToProfitDiffGroup = 0
                    SubNetPrice = 0
                    SubTotalCostPrice = 0
                End If
                ' Writes the group's header row, coloured with AdminBGColor, before that group's
                ' first department row.
                outputString += "<tr><td colspan=""14"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + dtTable.Rows(I)("ProductGroupName") + "</td></tr>"
            End If
            outputString &= "<tr bgColor=""" & RowColor & """>"
            If Not IsDBNull(dtTable.Rows(I)("ProductDeptCode")) Then
                outputString += "<td align=""left"" class=""" & TDClass & """>" & dtTable.Rows(I)("ProductDeptCode") & "</td>"
            Else
                outputString &= "<td align=""left"" class=""" & TDClass & """>" & "-" & "</td>"
            End If
            If Not IsDBNull(dtTable.Rows(I)("ProductDeptName")) Then
                outputString += "<td align=""left"" class=""" & TDClass & """>" & dtTable.Rows(I)("ProductDeptName") + ProductDeptName & "</td>"
            Else
                outputString &= "<td align=""left"" class=""" & TDClass & """>" & "-" & "</td>"
            End If
            If Not IsDBNull(dtTable.Rows(I)("Amount")) Then
                outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(dtTable.Rows(I)("Amount"), "##,##0.0") & "</td>"
                ' The quantity sold feeds both the group and grand quantity totals.
                SoldAmount = dtTable.Rows(I)("Amount")
                SubAmount += SoldAmount
                TotalAmount += SoldAmount
                ' Share of all units sold; for example, 30 units out of a report total of 120
                ' shows 25.00%.
                outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SoldAmount / UnitsProduct * 100, "##,##0.00") & "%</td>"
            Else
                outputString &= "<td align=""right"" class=""" & TDClass & """>" & "-" & "</td>"
                outputString &= "<td align=""right"" class=""" & TDClass & """>" & "-" & "</td>"
                SoldAmount = 0
            End If
            If Not IsDBNull(dtTable.Rows(I)("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(I)("ProductExcludeVAT")) Then
                ' Gross is the retail price plus the amount for products excluded from VAT; for
                ' example, 500 + 20 gives 520, shown as that value's share of TotalAmountAll.
                SubTotalAmount = dtTable.Rows(I)("TotalRetailPrice") + dtTable.Rows(I)("ProductExcludeVAT")
                outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubTotalAmount, "##,##0.00") & "</td>"
                outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubTotalAmount / TotalAmountAll * 100, "##,##0.00") & "%</td>"
                SubTotalGrossPrice += (dtTable.Rows(I)("TotalRetailPrice") + dtTable.Rows(I)("ProductExcludeVAT"))
                TotalMakeGrossPrice += (dtTable.Rows(I)("TotalRetailPrice") + dtTable.Rows(I)("ProductExcludeVAT"))
            Else
                outputString &= "<td align=""right"" class=""" & TDClass & """>" & "0.00" & "</td>"
                outputString &= "<td align=""right"" class=""" & TDClass & """>" & "0.00%" & "</td>"
            End If
            If Not IsDBNull(dtTable.Rows(I)("ServiceCharge")) And Not IsDBNull(dtTable.Rows(I)("ServiceChargeVAT")) Then
                TotalService += dtTable.Rows(I)("ServiceCharge") + dtTable.Rows(I)("ServiceChargeVAT")
                TotalServiceAll += dtTable.Rows(I)("ServiceCharge") + dtTable.Rows(I)("ServiceChargeVAT")
            End If

            ' The direct price discount is retail minus the price actually charged, e.g. 500 - 450
            ' = 50, and it is added to both the group sum and the grand sum.
            If Not IsDBNull(dtTable.Rows(I)("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(I)("TotalPrice")) Then
                SubDiscountPrice = dtTable.Rows(I)("TotalRetailPrice") - dtTable.Rows(I)("TotalPrice")
                SubDiscount += (dtTable.Rows(I)("TotalRetailPrice") - dtTable.Rows(I)("TotalPrice"))
                TotalDiscount += (dtTable.Rows(I)("TotalRetailPrice") - dtTable.Rows(I)("TotalPrice"))
            Else
                SubDiscountPrice = 0
            End If

            ' Resets the per-row total of the other discount types. Each non-null discount column
            ' then adds to it and to its typed grand bucket in TotalDiscountAll.
            SubCouponDiscount = 0
            If Not IsDBNull(dtTable.Rows(I)("MemberDiscount")) Then
                SubCouponDiscount += dtTable.Rows(I)("MemberDiscount")
                TotalDiscountAll(2) += dtTable.Rows(I)("MemberDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(I)("StaffDiscount")) Then
                SubCouponDiscount += dtTable.Rows(I)("StaffDiscount")
                TotalDiscountAll(3) += dtTable.Rows(I)("StaffDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(I)("CouponDiscount")) Then
                SubCouponDiscount += dtTable.Rows(I)("CouponDiscount")
                TotalDiscountAll(4) += dtTable.Rows(I)("CouponDiscount")
            End If
            ' The percent, per-product and compensate discounts all go into bucket 6, so that
            ' bucket combines three separate columns.
            If Not IsDBNull(dtTable.Rows(I)("OtherPercentDiscount")) Then
                SubCouponDiscount += dtTable.Rows(I)("OtherPercentDiscount")
                TotalDiscountAll(6) += dtTable.Rows(I)("OtherPercentDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(I)("EachProductOtherDiscount")) Then
                SubCouponDiscount += dtTable.Rows(I)("EachProductOtherDiscount")
                TotalDiscountAll(6) += dtTable.Rows(I)("EachProductOtherDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(I)("VoucherDiscount")) Then
                SubCouponDiscount += dtTable.Rows(I)("VoucherDiscount")
                TotalDiscountAll(5) += dtTable.Rows(I)("VoucherDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(I)("CompensateOtherDiscount")) Then
                SubCouponDiscount += dtTable.Rows(I)("CompensateOtherDiscount")
                TotalDiscountAll(6) += dtTable.Rows(I)("CompensateOtherDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(I)("PricePromotionDiscount")) Then
                SubCouponDiscount += dtTable.Rows(I)("PricePromotionDiscount")
                TotalDiscountAll(1) += dtTable.Rows(I)("PricePromotionDiscount")
            End If
            ' The group sum and the grand sum of these other discounts are kept apart from
            ' SubDiscount and TotalDiscount, and each subtotal or grand total adds the two pairs
            ' together.
            SubDiscountAll += SubCouponDiscount
            TotalDiscountOther += SubCouponDiscount
            ' Total discount for the row; for example, a price discount of 50 plus a member
            ' discount of 20 and a coupon of 10 shows 80.00.
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubCouponDiscount + SubDiscountPrice, "##,##0.00") & "</td>"

            ' Net is the pre-VAT price plus the VAT-excluded product amount. When the check fails,
            ' net is set to 0, and the profit and margin cells below then work from 0.
            If Not IsDBNull(dtTable.Rows(I)("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(I)("ProductExcludeVAT")) And Not IsDBNull(dtTable.Rows(I)("ServiceChargeVAT")) Then
                SubTotalAmountAll = dtTable.Rows(I)("TotalPriceBeforeVAT") + dtTable.Rows(I)("ProductExcludeVAT")
                outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubTotalAmountAll, "##,##0.00") & "</td>"
                outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubTotalAmountAll / TotalPriceBeforeVATAll * 100, "##,##0.00") & "%</td>"
                SubToProfitActAll += SubTotalAmountAll
                TotalPriceBeforeVAT += SubTotalAmountAll
                SubNetPrice += SubTotalAmountAll
                TotalNetPrice += SubTotalAmountAll
            Else
                SubTotalAmountAll = 0
                outputString &= "<td align=""right"" class=""" & TDClass & """>" & "0.00" & "</td>"
                outputString &= "<td align=""right"" class=""" & TDClass & """>" & "0.00%" & "</td>"
            End If

            ' Reset on every row, so a row without package data cannot reuse the previous row's
            ' package base.
            SubPackagePrice = 0
            If Not IsDBNull(dtTable.Rows(I)("PackageSalePrice")) And Not IsDBNull(dtTable.Rows(I)("AvgPackageCost")) Then
                ' Margin base adjusted for packages; for example, net 1,000, package sale price
                ' 200 and average package cost 150 give 950.
                SubPackagePrice = SubTotalAmountAll - dtTable.Rows(I)("PackageSalePrice") + dtTable.Rows(I)("AvgPackageCost")
            End If

            If Not IsDBNull(dtTable.Rows(I)("ProductCost")) Then
                outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(dtTable.Rows(I)("ProductCost"), "##,##0.00") & "</td>"
                outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubTotalAmountAll - dtTable.Rows(I)("ProductCost"), "##,##0.00") & "</td>"
                ' A zero base would divide by zero, so "-" is shown. For example, base 950 and
                ' cost 600 give (950-600)*100/950 = 36.84%.
                If SubPackagePrice <> 0 Then
                    outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(((SubPackagePrice - dtTable.Rows(I)("ProductCost")) * 100) / SubPackagePrice, "##,##0.00") & "%</td>"
                Else
                    outputString &= "<td align=""right"" class=""" & TDClass & """>" & "-" & "</td>"
                End If
                SubTotalCostPrice += dtTable.Rows(I)("ProductCost")
                TotalCostPriceAll += dtTable.Rows(I)("ProductCost")
            Else
                ' A missing cost is shown as 0.00, profit then equals the net amount, and the
                ' group and grand cost sums are left unchanged.
                outputString &= "<td align=""right"" class=""" & TDClass & """>" & "0.00" & "</td>"
                outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubTotalAmountAll, "##,##0.00") & "</td>"
                outputString &= "<td align=""right"" class=""" & TDClass & """>" & "0.00%" & "</td>"
            End If
            outputString &= "</tr>"
            CntProduct = CntProduct + 1
            ' Stores this row's group, treating null as 0, so the next iteration can detect a
            ' group change.
            If Not IsDBNull(dtTable.Rows(I)("ProductGroupID")) Then
                LastProductGroup = dtTable.Rows(I)("ProductGroupID")
            Else
                LastProductGroup = 0
            End If
        Next
        ' CntProduct starts at 1 and only ever grows, so this condition is always true. A closing
        ' subtotal row is therefore written even when dtTable has no rows.
        If CntProduct > 0 Then
            outputString &= "<tr bgColor=""" & RowColor & """>"
            If I > 0 Then
                outputString += "<td colspan=""2"" align=""right"" class=""" + TDClass + """>" + "Total for " + dtTable.Rows(I - 1)("ProductGroupName") + "</td>"
            Else
                outputString &= "<td colspan=""2"" align=""right"" class=""" & TDClass & """>" & "</td>"
            End If
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubAmount, "##,##0.0") & "</td>"
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubAmount / UnitsProduct * 100, "##,##0.00") & "%</td>"
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubTotalGrossPrice, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubTotalGrossPrice / TotalAmountAll * 100, "##,##0.00") & "%</td>"
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubDiscount + SubDiscountAll, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubNetPrice, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubNetPrice / TotalPriceBeforeVATAll * 100, "##,##0.00") & "%</td>"
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubTotalCostPrice, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(SubNetPrice - SubTotalCostPrice, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format((SubNetPrice - SubTotalCostPrice) / SubNetPrice * 100, "##,##0.00") & "%</td>"
            outputString &= "</tr>"
        End If

        ' The grand total row, coloured with GrayBGColor, appears only when there is at least one
        ' data row.
        If dtTable.Rows.Count > 0 Then
            outputString &= "<tr bgColor=""" & GrayBGColor & """>"
            outputString &= "<td colspan=""2"" align=""right"" class=""" & TDClass & """>" & "Grand Total" & "</td>"
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(TotalAmount, "##,##0.0") & "</td>"
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(TotalAmount / UnitsProduct * 100, "##,##0.00") & "%</td>"
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(TotalMakeGrossPrice, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(TotalMakeGrossPrice / TotalAmountAll * 100, "##,##0.00") & "%</td>"
            ' Grand discount combines the direct price discounts with all other discount types,
            ' matching how each department row's discount cell is formed.
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(TotalDiscount + TotalDiscountOther, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(TotalNetPrice, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(TotalNetPrice / TotalPriceBeforeVATAll * 100, "##,##0.00") & "%</td>"
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(TotalCostPriceAll, "##,##0.00") & "</td>"
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format(TotalNetPrice - TotalCostPriceAll, "##,##0.00") & "</td>"
            ' The grand margin is net-based like the group subtotals, e.g. net 10,000 and cost
            ' 7,000 give 30.00%.
            outputString &= "<td align=""right"" class=""" & TDClass & """>" & Format((TotalNetPrice - TotalCostPriceAll) / TotalNetPrice * 100, "##,##0.00") & "%</td>"
            outputString &= "</tr>"
        End If

        ' The closing tag is appended after all rows, so the caller must have opened the table
        ' with matching column headings.
        outputString &= "</table>"

    End Function
End Class
