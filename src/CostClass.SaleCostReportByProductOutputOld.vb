' Builds HTML table rows for a sales-and-cost report from a DataTable of product sale lines,
' grouped by product group and then department. A first pass over the rows sums quantity, retail
' value, sale value and cost for the whole report, because the percentage columns divide by these
' sums. A second pass writes a header for each department, one row per product and a summary row
' whenever the department or group changes, keeping running totals for the department, the group
' and the whole report. After the loop it closes the last department and group and adds a grand
' total row. The costing type read through the connection decides whether CostPerUnit is read as a
' unit cost or, for ProductSetType 6 and 7, as a whole line cost.
Imports CostingClass.melviTia
Imports System.Math
Imports System.Web
Imports MySql.Data.MySqlClient
Imports BackOfficeClass.Configuration

Namespace Global.CostingClass
    Namespace melviTia
        Partial Public Class CostClass

            ''' <summary>
            ''' The HTML is passed back through outputString, which is cleared first, and grandTotal
            ''' is set to the sum of SalePrice. dtTable must supply the columns read below: Amount,
            ''' SalePrice, TotalRetailPrice, CostPerUnit, ProductSetType, VATType, the group and
            ''' department codes and names, the product fields and the discount columns. Rows must
            ''' already be ordered by group and then department, because each row is compared only
            ''' with the row before it; an unsorted table would reopen the same department under a
            ''' second header. ShopID, SelMonth, SelYear, StartDate and EndDate are only placed into
            ''' the cost detail links.
            ''' </summary>
            Public Function SaleCostReportByProductOutputOld(ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal dtTable As DataTable, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
                outputString = ""
                Dim i As Integer
                Dim currentColumn As Integer
                Dim LastProductGroupCode As String
                Dim LastProductDeptCode As String
                Dim context As String, strAsterisk As String = ""
                Dim BGColor As String = "white"
                Dim SalesPriceTotal As Double = 0
                Dim LastSalesCostDeptTotal As Double = 0
                Dim GroupSoldAmount As Double = 0
                Dim LastSalesCostTypeTotal As Double = 0
                Dim CostPerUnitTotal As Double = 0
                Dim TotalRelaPriceTotal As Double = 0
                Dim grandSaleTotal As Double = 0
                Dim GrandTotalRetail As Double = 0
                Dim grandCost As Double = 0
                Dim grandSaleQty As Double = 0
                Dim SalesPriceDeptTotal As Double = 0
                Dim SalesPriceGroupTotal As Double = 0
                Dim SalesPriceTypeTotal As Double = 0
                Dim CostPerUnitDeptTotal As Double = 0
                Dim CostPerUnitGroupTotal As Double = 0
                Dim CostPerUnitTypeTotal As Double = 0
                Dim TotalRelaPriceDeptTotal As Double = 0
                Dim TotalRelaPriceGroupTotal As Double = 0
                Dim TotalRelaPriceTypeTotal As Double = 0
                Dim SalesCostTypeTotal As Double = 0
                Dim GroupTotalDiscount As Double = 0
                Dim GrandTotalDiscount As Double = 0
                Dim LastSellingPrice_dec As Double = 0
                Dim VoucherDiscount_dec As Double = 0
                Dim ETCDiscount_dec As Double = 0
                Dim TotalDiscountAllItem_dec As Double = 0
                Dim MemberDiscount_dec As Double = 0
                Dim CouponDiscount_dec As Double = 0
                Dim LastTotalSaleQty_dec As Double = 0
                Dim DeptTotalRetail As Double = 0
                Dim detailDt As DataTable
                Dim LastSellingPrice_bef As Double = 0
                Dim ProductDiscountArray_dec(7) As Double
                Dim CurrentMarginValue_dec As Double = 0
                Dim LPropertyInfo As New CPreferences
                Dim LastActualUnitCost_dec As Double = 0
                Dim CurrentSellingPrice_dec As Double = 0
                Dim LastActualUnitCost_bef As Double = 0
                Dim DeptTotalDiscount As Double = 0
                Dim SalesCostTypeDeptTotal As Double = 0
                Dim CostCalculationPrintType_dec As Integer
                Dim ProductDeptCode As String
                Dim ProductGroupCode As String
                Dim DiffSum As Double = 0
                Dim PReturn As String
                Dim DiscountValue As Double
                Dim AmountSum As Double
                Dim TotalSalesValue As Double = 0

                detailDt = LPropertyInfo.PropertyInfo(1, objCnn)
                ' The costing type is fixed for the whole call and steers every cost calculation
                ' below: -1 takes CostPerUnit as a price per unit, and any other value treats rows
                ' of ProductSetType 6 or 7 as already holding the full line cost.
                CostCalculationPrintType_dec = ChkCostingType(objCnn)
                Dim txtClass As String = "smallText"
                ' currentColumn is the row number printed in the first cell; it restarts at 1
                ' under every department header.
                currentColumn = 1
                ' AmountSum starts at zero here and the first pass adds to it, so a table with no
                ' Amount values leaves every quantity percentage divided by zero.
                AmountSum = 0

                ' This first pass builds the report-wide denominators before any row is written,
                ' since every percentage column divides by them. AmountSum sums Amount,
                ' TotalSalesValue sums SalePrice and TotalRelaPriceTypeTotal sums TotalRetailPrice.
                For i = 0 To dtTable.Rows.Count - 1
                    If Not IsDBNull(dtTable.Rows(i).Item("Amount")) Then AmountSum += dtTable.Rows(i).Item("Amount")
                    If Not IsDBNull(dtTable.Rows(i).Item("SalePrice")) Then TotalSalesValue += dtTable.Rows(i).Item("SalePrice")
                    If Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then TotalRelaPriceTypeTotal += dtTable.Rows(i).Item("TotalRetailPrice")
                    If Not IsDBNull(dtTable.Rows(i).Item("CostPerUnit")) Then
                        ' With batch costing (any value other than -1), CostPerUnit on
                        ' ProductSetType 6 or 7 already holds the whole line cost, so it is added
                        ' as is. Other rows add CostPerUnit × Amount. For example, 2.50 × 4 gives
                        ' 10.00, while a type 6 row holding 10.00 adds 10.00. This must match the
                        ' same test in the row pass, so the grand cost agrees with the department
                        ' and group costs.
                        If (dtTable.Rows(i).Item("ProductSetType") = 6 Or dtTable.Rows(i).Item("ProductSetType") = 7) And CostCalculationPrintType_dec <> -1 Then
                            CostPerUnitTotal += dtTable.Rows(i).Item("CostPerUnit")
                        Else
                            CostPerUnitTotal += (dtTable.Rows(i).Item("CostPerUnit") * dtTable.Rows(i).Item("Amount"))
                        End If
                    End If
                Next

                ' This second pass writes the rows. It relies on the first pass having finished,
                ' since every row's share columns divide by AmountSum, TotalRelaPriceTypeTotal and
                ' TotalSalesValue.
                For i = 0 To dtTable.Rows.Count - 1
                    ' A null group or department code is turned into an empty string, the same way
                    ' it is stored at the end of the loop, so the two sides of the comparison
                    ' below are always built alike.
                    If Not IsDBNull(dtTable.Rows(i).Item("ProductGroupCode")) Then
                        ProductGroupCode = dtTable.Rows(i).Item("ProductGroupCode")
                    Else
                        ProductGroupCode = ""
                    End If
                    If Not IsDBNull(dtTable.Rows(i).Item("ProductDeptCode")) Then
                        ProductDeptCode = dtTable.Rows(i).Item("ProductDeptCode")
                    Else
                        ProductDeptCode = ""
                    End If
                    ' A new header is written for the first row, and when the group code or the
                    ' department code differs from the previous row. A change of department inside
                    ' the same group closes only the department; the group check below handles the
                    ' group.
                    If Not (LastProductGroupCode = ProductGroupCode And LastProductDeptCode = ProductDeptCode) Or i = 0 Then
                        ' The first row has no earlier department to close, so summaries are
                        ' written only from the second header on. They describe the department
                        ' that just ended, which is why names are read from row i - 1.
                        If i <> 0 Then

                            'Sum Sub Dept
                            outputString &= "<tr bgColor=""" & BGColor & """>"
                            outputString += "<td colspan=""4"" align=""right"" class=""" + txtClass + """>Summary for " + HttpUtility.HtmlEncode(dtTable.Rows(i - 1).Item("ProductDeptName")) + "</td>"
                            ' The summary row spans 17 cells like a product row: four label cells,
                            ' then quantity, quantity share, retail, retail share, discount,
                            ' sales, sales share, an empty cell, cost, cost share, gross profit,
                            ' gross profit share and an empty cell.
                            outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((LastTotalSaleQty_dec), "##,##0.0") & "</td>"
                            ' Quantity share of the whole report, for example 30 units out of an
                            ' AmountSum of 120 prints 25.00%.
                            outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format(((LastTotalSaleQty_dec) / AmountSum * 100), "##,##0.00") & "%</td>"
                            outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((DeptTotalRetail), "##,##0.00") & "</td>"
                            outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((DeptTotalRetail / TotalRelaPriceTypeTotal * 100), "##,##0.00") & "%</td>"
                            outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((DeptTotalDiscount), "##,##0.00") & "</td>"
                            outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((LastSellingPrice_dec), "##,##0.00") & "</td>"
                            ' This is the department's share of all sales.
                            outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((LastSellingPrice_dec / TotalSalesValue * 100), "##,##0.00") & "%</td>"

                            outputString &= "<td></td>"
                            outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((LastActualUnitCost_dec), "##,##0.00") & "</td>"
                            ' Cost is shown as a share of the department's sales, and the next two
                            ' cells give gross profit and its share. With sales of 100.00 and cost
                            ' of 60.00 this prints 60.00%, then 40.00 and 40.00%.
                            outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format(((LastActualUnitCost_dec * 100) / LastSellingPrice_dec), "##,##0.00") & "%</td>"
                            outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((LastSellingPrice_dec - LastActualUnitCost_dec), "##,##0.00") & "</td>"
                            outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format(((LastSellingPrice_dec - LastActualUnitCost_dec) * 100 / LastSellingPrice_dec), "##,##0.00") & "%</td>"
                            outputString &= "<td></td>"
                            outputString &= "</tr>"

                            ' Department totals are rolled into the group accumulators here,
                            ' before they are cleared below for the next department.
                            GroupTotalDiscount += DeptTotalDiscount
                            GroupSoldAmount += LastTotalSaleQty_dec
                            SalesCostTypeTotal += LastSellingPrice_dec
                            TotalRelaPriceGroupTotal += DeptTotalRetail

                        End If
                        ' The group check runs after the department summary so that the finished
                        ' department has already been added into the group accumulators; reversing
                        ' the two blocks would leave the last department out of its group's
                        ' summary.
                        If Not (LastProductGroupCode = ProductGroupCode) Then
                            If i <> 0 Then

                                'Sum Sub Dept
                                outputString &= "<tr bgColor=""" & GrayBGColor & """>"
                                ' Group summaries use GrayBGColor so they stand apart from the
                                ' department summaries, which use BGColor.
                                outputString += "<td colspan=""4"" align=""right"" class=""" + txtClass + """>Summary for " + HttpUtility.HtmlEncode(dtTable.Rows(i - 1).Item("ProductGroupName")) + " group</td>"
                                outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((GroupSoldAmount), "##,##0.0") & "</td>"
                                outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((GroupSoldAmount / AmountSum * 100), "##,##0.00") & "%</td>"
                                outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((TotalRelaPriceGroupTotal), "##,##0.00") & "</td>"
                                outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((TotalRelaPriceGroupTotal / TotalRelaPriceTypeTotal * 100), "##,##0.00") & "%</td>"
                                outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((GroupTotalDiscount), "##,##0.00") & "</td>"
                                ' SalesCostTypeTotal holds the group's sales, taken from each
                                ' closed department's LastSellingPrice_dec.
                                outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((SalesCostTypeTotal), "##,##0.00") & "</td>"
                                outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((SalesCostTypeTotal / TotalSalesValue * 100), "##,##0.00") & "%</td>"

                                outputString &= "<td></td>"
                                ' SalesCostTypeDeptTotal holds the group's cost. It gains each
                                ' product row's line cost directly in the cost block further down,
                                ' rather than being rolled up from department totals, and it is
                                ' cleared only when the group changes.
                                outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((SalesCostTypeDeptTotal), "##,##0.00") & "</td>"
                                outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((SalesCostTypeDeptTotal * 100 / SalesCostTypeTotal), "##,##0.00") & "%</td>"
                                ' Group gross profit is group sales minus group cost; for example
                                ' 500.00 sales and 320.00 cost print 180.00 and 36.00%.
                                outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((SalesCostTypeTotal - SalesCostTypeDeptTotal), "##,##0.00") & "</td>"
                                outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format(((SalesCostTypeTotal - SalesCostTypeDeptTotal) * 100 / SalesCostTypeTotal), "##,##0.00") & "%</td>"
                                outputString &= "<td></td>"
                                outputString &= "</tr>"
                            End If

                            ' Group accumulators are cleared only on a change of group, so they
                            ' keep adding across every department inside one group.
                            GroupTotalDiscount = 0
                            GroupSoldAmount = 0
                            SalesCostTypeTotal = 0
                            TotalRelaPriceGroupTotal = 0
                            SalesCostTypeDeptTotal = 0

                        End If
                        'Sub Dept Header
                        outputString += "<tr><td colspan=""17"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + HttpUtility.HtmlEncode(dtTable.Rows(i).Item("ProductGroupName")) + " :: " + HttpUtility.HtmlEncode(dtTable.Rows(i).Item("ProductDeptName")) + "</td></tr>"

                        currentColumn = 1

                        ' Department totals are cleared only after the summary above has printed
                        ' them and added them into the group totals.
                        LastTotalSaleQty_dec = 0
                        DeptTotalDiscount = 0
                        LastSellingPrice_dec = 0
                        DeptTotalRetail = 0
                        LastActualUnitCost_dec = 0

                    End If

                    ' These two hold the current row's sale and line cost for the gross profit
                    ' cells. They are reset for each row so that a row with a null SalePrice or
                    ' CostPerUnit counts that value as 0 and does not reuse the previous row's
                    ' figure.
                    CurrentSellingPrice_dec = 0
                    LastActualUnitCost_bef = 0
                    outputString &= "<tr bgColor=""" & BGColor & """>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & (currentColumn).ToString & ")</td>"

                    If Not IsDBNull(dtTable.Rows(i).Item("ProductCode")) Then
                        outputString += "<td align=""left"" class=""" & txtClass & """>" & HttpUtility.HtmlEncode(dtTable.Rows(i).Item("ProductCode")) & "</td>"
                    Else
                        outputString &= "<td align=""left"" class=""" & txtClass & """>-</td>"
                    End If

                    ' A negative ProductSetType appends "**" to the product name. The marker is
                    ' added only when ProductName is present, not when OtherFoodName is used
                    ' instead.
                    If dtTable.Rows(i).Item("ProductSettype") < 0 Then
                        strAsterisk = "**"
                    Else
                        strAsterisk = ""
                    End If

                    If Not IsDBNull(dtTable.Rows(i).Item("ProductName")) Then
                        outputString += "<td align=""left"" class=""" & txtClass & """>" & HttpUtility.HtmlEncode(dtTable.Rows(i).Item("ProductName")) + strAsterisk & "</td>"
                    ElseIf Not IsDBNull(dtTable.Rows(i).Item("OtherFoodName")) Then
                        outputString += "<td align=""left"" class=""" & txtClass & """>" & HttpUtility.HtmlEncode(dtTable.Rows(i).Item("OtherFoodName")) & "</td>"
                    Else
                        outputString &= "<td align=""left"" class=""" & txtClass & """>-</td>"
                    End If

                    ' The unit retail price is TotalRetailPrice divided by Amount, for example
                    ' 120.00 over 4 gives 30.00. A dash is shown when either value is null or
                    ' Amount is zero, so this cell never divides by zero.
                    If Not IsDBNull(dtTable.Rows(i).Item("Amount")) And Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then
                        If dtTable.Rows(i).Item("Amount") <> 0 Then
                            outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((dtTable.Rows(i).Item("TotalRetailPrice") / dtTable.Rows(i).Item("Amount")), "##,##0.00") & "</td>"
                        Else
                            outputString &= "<td align=""right"" class=""" & txtClass & """>-</td>"
                        End If
                    Else
                        outputString &= "<td align=""right"" class=""" & txtClass & """>-</td>"
                    End If

                    ' Quantity is added to the department and grand totals only when Amount is not
                    ' null; a null row shows dashes and adds nothing.
                    If Not IsDBNull(dtTable.Rows(i).Item("Amount")) Then
                        outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format(dtTable.Rows(i).Item("Amount"), "##,##0.0") & "</td>"
                        outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((dtTable.Rows(i).Item("Amount") / AmountSum * 100), "##,##0.00") & "%</td>"
                        LastTotalSaleQty_dec += dtTable.Rows(i).Item("Amount")
                        grandSaleQty += dtTable.Rows(i).Item("Amount")
                    Else
                        outputString &= "<td align=""right"" class=""" & txtClass & """>-</td>"
                        outputString &= "<td align=""right"" class=""" & txtClass & """>-</td>"
                    End If

                    ' A row without TotalRetailPrice shows 0.00 and 0.00% and adds nothing to the
                    ' department or grand retail totals.
                    If Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then
                        DeptTotalRetail += dtTable.Rows(i).Item("TotalRetailPrice")
                        GrandTotalRetail += dtTable.Rows(i).Item("TotalRetailPrice")
                        outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format(dtTable.Rows(i).Item("TotalRetailPrice"), "##,##0.00") & "</td>"
                        outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((dtTable.Rows(i).Item("TotalRetailPrice") / TotalRelaPriceTypeTotal * 100), "##,##0.00") & "%</td>"
                    Else
                        outputString &= "<td align=""right"" class=""" & txtClass & """>0.00</td>"
                        outputString &= "<td align=""right"" class=""" & txtClass & """>0.00%</td>"
                    End If

                    'Discount
                    DiscountValue = 0

                    ' Each discount kind is added to its own slot of ProductDiscountArray_dec: 1
                    ' price promotion, 2 member, 3 staff, 4 coupon, 5 voucher and 6 both
                    ' other-discount columns. DiscountValue is set again from the prices just
                    ' below, so the sum built here does not reach the discount cell.
                    If Not IsDBNull(dtTable.Rows(i).Item("MemberDiscount")) Then
                        DiscountValue += dtTable.Rows(i).Item("MemberDiscount")
                        ProductDiscountArray_dec(2) += dtTable.Rows(i).Item("MemberDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(i).Item("StaffDiscount")) Then
                        DiscountValue += dtTable.Rows(i).Item("StaffDiscount")
                        ProductDiscountArray_dec(3) += dtTable.Rows(i).Item("StaffDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(i).Item("CouponDiscount")) Then
                        DiscountValue += dtTable.Rows(i).Item("CouponDiscount")
                        ProductDiscountArray_dec(4) += dtTable.Rows(i).Item("CouponDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(i).Item("OtherPercentDiscount")) Then
                        DiscountValue += dtTable.Rows(i).Item("OtherPercentDiscount")
                        ProductDiscountArray_dec(6) += dtTable.Rows(i).Item("OtherPercentDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(i).Item("EachProductOtherDiscount")) Then
                        DiscountValue += dtTable.Rows(i).Item("EachProductOtherDiscount")
                        ProductDiscountArray_dec(6) += dtTable.Rows(i).Item("EachProductOtherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(i).Item("VoucherDiscount")) Then
                        DiscountValue += dtTable.Rows(i).Item("VoucherDiscount")
                        ProductDiscountArray_dec(5) += dtTable.Rows(i).Item("VoucherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(i).Item("PricePromotionDiscount")) Then
                        DiscountValue += dtTable.Rows(i).Item("PricePromotionDiscount")
                        ProductDiscountArray_dec(1) += dtTable.Rows(i).Item("PricePromotionDiscount")
                    End If

                    ' The discount column is retail value minus sale. For example, 120.00 retail
                    ' sold for 100.00 shows 20.00. A missing price counts as 0, as its cell shows.
                    If Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then DiscountValue = dtTable.Rows(i).Item("TotalRetailPrice") Else DiscountValue = 0
                    If Not IsDBNull(dtTable.Rows(i).Item("SalePrice")) Then DiscountValue -= dtTable.Rows(i).Item("SalePrice")
                    ' The same retail-minus-sale figure goes into both the department and the
                    ' grand discount totals, so the department summaries add up to the grand
                    ' total.
                    DeptTotalDiscount += DiscountValue
                    GrandTotalDiscount += DiscountValue
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((DiscountValue), "##,##0.00") & "</td>"

                    ' When SalePrice is present it is added to the department and grand sales
                    ' totals and kept as this row's sale for gross profit. Otherwise the row shows
                    ' 0.00 and a dash and adds nothing.
                    If Not IsDBNull(dtTable.Rows(i).Item("SalePrice")) Then

                        outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((dtTable.Rows(i).Item("SalePrice")), "##,##0.00") & "</td>"
                        outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((dtTable.Rows(i).Item("SalePrice") * 100 / TotalSalesValue), "##,##0.00") & "%</td>"

                        LastSellingPrice_dec += dtTable.Rows(i).Item("SalePrice")
                        grandSaleTotal += dtTable.Rows(i).Item("SalePrice")
                        CurrentSellingPrice_dec = dtTable.Rows(i).Item("SalePrice")
                    Else
                        outputString &= "<td align=""right"" class=""" & txtClass & """>0.00</td>"
                        outputString &= "<td align=""right"" class=""" & txtClass & """>-</td>"
                    End If

                    ' VATType 0 prints N, 1 prints V, and any other value prints E in the last
                    ' column.
                    If dtTable.Rows(i).Item("VATType") = 0 Then
                        PReturn = "N"
                    ElseIf dtTable.Rows(i).Item("VATType") = 1 Then
                        PReturn = "V"
                    Else
                        PReturn = "E"
                    End If

                    ' With no CostPerUnit the row shows 0.00 in the unit cost, line cost and cost
                    ' share cells and adds no cost, so its gross profit equals its sale.
                    If Not IsDBNull(dtTable.Rows(i).Item("CostPerUnit")) Then
                        ' Unit costing prints CostPerUnit and CostPerUnit × Amount as plain
                        ' figures with no detail link, for example 2.50 and 10.00 for 4 units.
                        If CostCalculationPrintType_dec = -1 Then
                            'In Case Unit Cost
                            outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((dtTable.Rows(i).Item("CostPerUnit")), "##,##0.00") & "</td>"
                            outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((dtTable.Rows(i).Item("CostPerUnit") * dtTable.Rows(i).Item("Amount")), "##,##0.00") & "</td>"

                        Else
                            'In Case Batch
                            If dtTable.Rows(i).Item("ProductSetType") = 6 Or dtTable.Rows(i).Item("ProductSetType") = 7 Then
                                ' Under batch costing a type 6 or 7 row holds the line cost, so
                                ' the unit cost shown is derived by dividing by Amount, for
                                ' example 10.00 over 4 gives 2.50.
                                outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((dtTable.Rows(i).Item("CostPerUnit") / dtTable.Rows(i).Item("Amount")), "##,##0.00") & "</td>"
                            Else
                                ' Other batch rows link their unit cost to a product detail popup.
                                ' Each value is passed through Uri.EscapeDataString, and any
                                ' apostrophe left in the dates is swapped for %27 so that it
                                ' cannot end the single-quoted JavaScript string holding the URL.
                                outputString &= "<td align=""right"" class=""" & txtClass & """><a class=""" & txtClass & """ href=""JavaScript: newWindow = window.open('../Inventory/product_details.aspx?ProductID=" & Uri.EscapeDataString(dtTable.Rows(i).Item("ProductID").ToString) & "&PMonthYearDate_Month=" & SelMonth.ToString & "&PMonthYearDate_Year=" & SelYear.ToString & "&StartDate=" & Replace(Uri.EscapeDataString(StartDate), "'", "%27") & "&EndDate=" & Replace(Uri.EscapeDataString(EndDate), "'", "%27") & "&ProductLevelID=" & ShopID.ToString & "&ProductSetType=" & Uri.EscapeDataString(dtTable.Rows(i).Item("ProductSetType").ToString) & "', '', 'width=1000,height=700,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & Format((dtTable.Rows(i).Item("CostPerUnit")), "##,##0.00") & "</a></td>"
                            End If
                            ' For a type 6 or 7 batch row the line cost itself becomes the link,
                            ' and it opens a different detail page from the one used above. Other
                            ' rows show CostPerUnit × Amount without a link.
                            If dtTable.Rows(i).Item("ProductSetType") = 6 Or dtTable.Rows(i).Item("ProductSetType") = 7 Then
                                outputString &= "<td align=""right"" class=""" & txtClass & """><a class=""" & txtClass & """ href=""JavaScript: newWindow = window.open('../Inventory/productflexible_details.aspx?ProductID=" & Uri.EscapeDataString(dtTable.Rows(i).Item("ProductID").ToString) & "&PMonthYearDate_Month=" & SelMonth.ToString & "&PMonthYearDate_Year=" & SelYear.ToString & "&StartDate=" & Replace(Uri.EscapeDataString(StartDate), "'", "%27") & "&EndDate=" & Replace(Uri.EscapeDataString(EndDate), "'", "%27") & "&ProductLevelID=" & ShopID.ToString & "&ProductSetType=" & Uri.EscapeDataString(dtTable.Rows(i).Item("ProductSetType").ToString) & "', '', 'width=1000,height=700,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & Format((dtTable.Rows(i).Item("CostPerUnit")), "##,##0.00") & "</a></td>"
                            Else
                                outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((dtTable.Rows(i).Item("CostPerUnit") * dtTable.Rows(i).Item("Amount")), "##,##0.00") & "</td>"
                            End If
                        End If

                        If Not IsDBNull(dtTable.Rows(i).Item("SalePrice")) Then
                            If dtTable.Rows(i).Item("SalePrice") <> 0 Then
                                ' Cost share of the row's sale uses the same line-cost test as the
                                ' totals. A type 6 or 7 batch row holding 10.00 against a sale of
                                ' 40.00 gives 25.00%, and so does 2.50 × 4 against 40.00 for any
                                ' other row. A zero or null SalePrice shows a dash instead of
                                ' dividing.
                                If (dtTable.Rows(i).Item("ProductSetType") = 6 Or dtTable.Rows(i).Item("ProductSetType") = 7) And CostCalculationPrintType_dec <> -1 Then
                                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((dtTable.Rows(i).Item("CostPerUnit") * 100 / dtTable.Rows(i).Item("SalePrice")), "##,##0.00") & "%</td>"
                                Else
                                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format(((dtTable.Rows(i).Item("CostPerUnit") * dtTable.Rows(i).Item("Amount")) * 100 / dtTable.Rows(i).Item("SalePrice")), "##,##0.00") & "%</td>"
                                End If
                            Else
                                outputString &= "<td align=""right"" class=""" & txtClass & """>-</td>"
                            End If
                        Else
                            outputString &= "<td align=""right"" class=""" & txtClass & """>-</td>"
                        End If

                        ' This test matches the first pass, so the department cost, the group cost
                        ' and CostPerUnitTotal add up the same line costs. LastActualUnitCost_bef
                        ' keeps this row's line cost for the gross profit cells.
                        If ((dtTable.Rows(i).Item("ProductSetType") = 6 Or dtTable.Rows(i).Item("ProductSetType") = 7) And CostCalculationPrintType_dec <> -1) Then
                            'In Case Batch
                            LastActualUnitCost_dec += dtTable.Rows(i).Item("CostPerUnit")
                            SalesCostTypeDeptTotal += dtTable.Rows(i).Item("CostPerUnit")
                            LastActualUnitCost_bef = dtTable.Rows(i).Item("CostPerUnit")

                        Else
                            LastActualUnitCost_dec += (dtTable.Rows(i).Item("CostPerUnit") * dtTable.Rows(i).Item("Amount"))
                            SalesCostTypeDeptTotal += (dtTable.Rows(i).Item("CostPerUnit") * dtTable.Rows(i).Item("Amount"))
                            LastActualUnitCost_bef = (dtTable.Rows(i).Item("CostPerUnit") * dtTable.Rows(i).Item("Amount"))
                        End If
                    Else
                        outputString &= "<td align=""right"" class=""" & txtClass & """>0.00</td>"
                        outputString &= "<td align=""right"" class=""" & txtClass & """>0.00</td>"
                        outputString &= "<td align=""right"" class=""" & txtClass & """>0.00</td>"
                    End If

                    'GP$
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((CurrentSellingPrice_dec - LastActualUnitCost_bef), "##,##0.00") & "</td>"
                    'GP(%)
                    If CurrentSellingPrice_dec <> 0 Then
                        outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format(((CurrentSellingPrice_dec - LastActualUnitCost_bef) * 100 / CurrentSellingPrice_dec), "##,##0.00") & "%</td>"
                    Else
                        outputString &= "<td align=""right"" class=""" & txtClass & """>-</td>"
                    End If
                    outputString &= "<td align=""center"" class=""" & txtClass & """>" & PReturn & "</td>"

                    outputString &= "</tr>"

                    ' The row number advances only after the row is written, and currentColumn is
                    ' set back to 1 at each new department header.
                    currentColumn += 1
                    ' The codes are stored after the row is written, so the next row compares
                    ' against this one. Null becomes "" here as at the top of the loop, so two rows
                    ' with missing codes count as the same department.
                    If Not IsDBNull(dtTable.Rows(i).Item("ProductGroupCode")) Then
                        LastProductGroupCode = dtTable.Rows(i).Item("ProductGroupCode")
                    Else
                        LastProductGroupCode = ""
                    End If
                    If Not IsDBNull(dtTable.Rows(i).Item("ProductDeptCode")) Then
                        LastProductDeptCode = dtTable.Rows(i).Item("ProductDeptCode")
                    Else
                        LastProductDeptCode = ""
                    End If
                Next

                ' After the loop i equals the row count, so i - 1 is the last row, whose
                ' department and group are still open. An empty table skips every summary and the
                ' output is only the closing tag.
                If dtTable.Rows.Count > 0 Then

                    outputString &= "<tr bgColor=""" & BGColor & """>"
                    ' This closes the last department with the same 17 cells as the department
                    ' summaries written inside the loop.
                    outputString += "<td colspan=""4"" align=""right"" class=""" + txtClass + """>Summary for " + HttpUtility.HtmlEncode(dtTable.Rows(i - 1).Item("ProductDeptName")) + "</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((LastTotalSaleQty_dec), "##,##0.0") & "</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format(((LastTotalSaleQty_dec) / AmountSum * 100), "##,##0.00") & "%</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((DeptTotalRetail), "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((DeptTotalRetail / TotalRelaPriceTypeTotal * 100), "##,##0.00") & "%</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((DeptTotalDiscount), "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((LastSellingPrice_dec), "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((LastSellingPrice_dec / TotalSalesValue * 100), "##,##0.00") & "%</td>"

                    outputString &= "<td></td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((LastActualUnitCost_dec), "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format(((LastActualUnitCost_dec * 100) / LastSellingPrice_dec), "##,##0.00") & "%</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((LastSellingPrice_dec - LastActualUnitCost_dec), "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format(((LastSellingPrice_dec - LastActualUnitCost_dec) * 100 / LastSellingPrice_dec), "##,##0.00") & "%</td>"
                    outputString &= "<td></td>"
                    outputString &= "</tr>"

                    'Sum Sub Dept
                    If dtTable.Rows.Count > 0 Then

                        outputString &= "<tr bgColor=""" & GrayBGColor & """>"
                        outputString += "<td colspan=""4"" align=""right"" class=""" + txtClass + """>Summary for " + HttpUtility.HtmlEncode(dtTable.Rows(i - 1).Item("ProductGroupName")) + " group</td>"
                        ' The final group totals add the open department's totals, because those
                        ' are rolled into the group accumulators only when a department closes
                        ' inside the loop, which never happens for the last department.
                        ' SalesCostTypeDeptTotal is not added to, since it gains each row's cost
                        ' directly.
                        outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((GroupSoldAmount + LastTotalSaleQty_dec), "##,##0.0") & "</td>"
                        outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format(((GroupSoldAmount + LastTotalSaleQty_dec) / AmountSum * 100), "##,##0.00") & "%</td>"
                        outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((TotalRelaPriceGroupTotal + DeptTotalRetail), "##,##0.00") & "</td>"
                        outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format(((TotalRelaPriceGroupTotal + DeptTotalRetail) / TotalRelaPriceTypeTotal * 100), "##,##0.00") & "%</td>"

                        outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((GroupTotalDiscount + DeptTotalDiscount), "##,##0.00") & "</td>"
                        outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((SalesCostTypeTotal + LastSellingPrice_dec), "##,##0.00") & "</td>"
                        outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format(((SalesCostTypeTotal + LastSellingPrice_dec) / TotalSalesValue * 100), "##,##0.00") & "%</td>"

                        outputString &= "<td></td>"
                        ' The group cost needs no addition here: SalesCostTypeDeptTotal already
                        ' holds every row of the open group, while group sales add the open
                        ' department's LastSellingPrice_dec.
                        outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((SalesCostTypeDeptTotal), "##,##0.00") & "</td>"
                        outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((SalesCostTypeDeptTotal * 100 / (SalesCostTypeTotal + LastSellingPrice_dec)), "##,##0.00") & "%</td>"

                        outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((SalesCostTypeTotal + LastSellingPrice_dec - SalesCostTypeDeptTotal), "##,##0.00") & "</td>"
                        outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format(((SalesCostTypeTotal + LastSellingPrice_dec - SalesCostTypeDeptTotal) * 100 / (SalesCostTypeTotal + LastSellingPrice_dec)), "##,##0.00") & "%</td>"
                        outputString &= "<td></td>"
                        outputString &= "</tr>"
                    End If

                    'Grand Total
                    outputString &= "<tr bgColor=""" & BGColor & """>"
                    ' The grand total row uses the running sums from the second pass for quantity,
                    ' retail, discount and sales.
                    outputString &= "<td colspan=""4"" align=""right"" class=""" & txtClass & """>Grand Total</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((grandSaleQty), "##,##0.0") & "</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((grandSaleQty / AmountSum * 100), "##,##0.00") & "%</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((GrandTotalRetail), "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((GrandTotalRetail / TotalRelaPriceTypeTotal * 100), "##,##0.00") & "%</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((GrandTotalDiscount), "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((grandSaleTotal), "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format(((grandSaleTotal) / TotalSalesValue * 100), "##,##0.00") & "%</td>"

                    outputString &= "<td></td>"
                    ' Grand cost comes from CostPerUnitTotal in the first pass, not from the row
                    ' totals, and grand gross profit is grandSaleTotal minus that cost.
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((CostPerUnitTotal), "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((CostPerUnitTotal * 100 / grandSaleTotal), "##,##0.00") & "%</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format((grandSaleTotal - CostPerUnitTotal), "##,##0.00") & "</td>"
                    outputString &= "<td align=""right"" class=""" & txtClass & """>" & Format(((grandSaleTotal - CostPerUnitTotal) * 100 / grandSaleTotal), "##,##0.00") & "%</td>"
                    outputString &= "<td></td>"
                    outputString &= "</tr>"
                End If

                outputString &= "</table>"

                ' grandTotal receives the sum of every non-null SalePrice, the same sum the first
                ' pass built in TotalSalesValue.
                grandTotal = grandSaleTotal
                Return context
            End Function

        End Class

    End Namespace
End Namespace
