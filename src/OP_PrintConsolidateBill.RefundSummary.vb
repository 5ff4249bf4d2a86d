' Builds a consolidated outpatient refund summary and sends it to the browser as an inline PDF.
' PrintConsolidatedRefundSummary loads an HTML template from the site's Html folder and fills its
' bracketed placeholders from the first row of the refund details table. It then writes one table
' row per product category by summing that category's detail rows. It fills the totals and amounts
' in words, turns the finished HTML into a PDF and writes it to the response. An exception at any
' step is logged, and nothing further is written after it.
Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports Cylaza.Mediware.CAS.Domain


Partial Class OP_PrintConsolidateBill
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState
    ''' <summary>
    ''' Hidden field that receives the CURRANCY value of the first refund row, so the rendered page
    ''' carries the refund's currency.
    ''' </summary>
    Protected WithEvents hdncurrency As System.Web.UI.HtmlControls.HtmlInputHidden

    ''' <summary>
    ''' Takes a consolidated refund number and, if it has detail rows, writes a PDF to the current
    ''' response. Header values and header-level totals come only from row 0 of the details table,
    ''' while the category table is built from all rows. Session values HoCode, UserName and
    ''' CounterName must be set, or their ToString call throws and the catch block only logs it. If
    ''' no rows come back, nothing is written and no error is logged.
    ''' </summary>
    Private Sub PrintConsolidatedRefundSummary(ByVal rocslno As String)

        Dim dtConsolidateRefundSummary As New DataTable
        Dim result As String = ""
        Dim GenFun As GenFunction
        Dim stringBuilder As System.Text.StringBuilder
        ' Totalrtdeduct and TotalrtCoPayment add up across every category. The other three are
        ' reset for each category row.
        Dim Totaldis, Totalgross, Totalrtdeduct, TotalrtCoPayment, totalAvalue As Double
        Dim dtInsurance As New DataTable
        Dim ObjOPBill As Cylaza.Mediware.CAS.Domain.OPBillBLL
        Dim ConsolidateRefund As New Cylaza.Mediware.CAS.Domain.OPConsolidateRefundBLL
        ObjOPBill = New Cylaza.Mediware.CAS.Domain.OPBillBLL
        stringBuilder = New System.Text.StringBuilder
        Dim Consolidateecopay As Double
        GenFun = New GenFunction()
        Dim Readhtml As System.IO.StreamReader
        Totalrtdeduct = 0
        TotalrtCoPayment = 0
        Dim strDefaultCurrency As String = ""
        Dim strCoinNotation As String
        Dim dtCurrencyfill As DataTable
        strCoinNotation = ""
        stringBuilder.Append("")
        Dim PageLayout As PrintTableList
        Dim printTable As PrintTable
        PageLayout = New PrintTableList()
        printTable = New PrintTable()

        Try
            spTitle.InnerText = ""
            Dim fi As System.IO.FileInfo
            Dim strPathName As String
            ' Server.MapPath("~") is the application root, so the template is read from its Html
            ' subfolder on disk.
            strPathName = Server.MapPath("~") + "\Html\"
            fi = New System.IO.FileInfo(strPathName + "PrintConsolidatedRefund.htm")
            Readhtml = fi.OpenText
            ' The template is HTML-decoded before any replacement, so entity-encoded text in the
            ' file becomes literal characters first.
            result = Server.HtmlDecode(Readhtml.ReadToEnd())
            Readhtml.Close()
            GenFun.HospitalInformation(result, "")

            dtConsolidateRefundSummary = ConsolidateRefund.ConsolidatedRefundDetails(rocslno, "")
            ' The first currency row supplies the currency name and coin notation used only by
            ' NumberToWords. With no rows both stay empty.
            dtCurrencyfill = ObjOPBill.GetCurrencyAsDt()
            If dtCurrencyfill.Rows.Count > 0 Then
                strDefaultCurrency = dtCurrencyfill.Rows(0)("CURRANCY") & ""
                strCoinNotation = dtCurrencyfill.Rows(0)("COINNOTATION") & ""
            End If

            If dtConsolidateRefundSummary.Rows.Count > 0 Then
                result = result.Replace("[Mh_Code]", Session("HoCode").ToString)

                ' A ROC_CANCEL value of "C" marks the refund as cancelled; any other value clears
                ' the [Cancel] placeholder.
                If dtConsolidateRefundSummary.Rows(0)("ROC_CANCEL").ToString = "C" Then
                    result = result.Replace("[Cancel]", "Cancelled")
                Else
                    result = result.Replace("[Cancel]", "")

                End If
                result = result.Replace("[PatientName]", dtConsolidateRefundSummary.Rows(0)("PTC_NAME").ToString)
                result = result.Replace("[Age/Sex]", dtConsolidateRefundSummary.Rows(0)("Age").ToString)
                ' The comma is added only when both address lines are non-empty. For example, "12
                ' Main" and "Town" give "12 Main,Town", while an empty second line leaves just "12
                ' Main".
                If dtConsolidateRefundSummary.Rows(0)("ptc_loadd1").ToString <> "" And dtConsolidateRefundSummary.Rows(0)("PTC_LOADD2").ToString <> "" Then
                    result = result.Replace("[Address]", dtConsolidateRefundSummary.Rows(0)("PTC_LOADD1").ToString & "," & dtConsolidateRefundSummary.Rows(0)("PTC_LOADD2").ToString)
                Else
                    result = result.Replace("[Address]", dtConsolidateRefundSummary.Rows(0)("PTC_LOADD1").ToString & dtConsolidateRefundSummary.Rows(0)("PTC_LOADD2").ToString)
                End If
                ' Credit refunds also show the customer name in the title, for example
                ' "(Credit-<CUC_NAME>)". Other payment types show only RPC_CACR.
                If dtConsolidateRefundSummary.Rows(0)("RPC_CACR").ToString = "Credit" Then
                    result = result.Replace("[Title]", " OUTPATIENT REFUND INVOICE SUMMARY (" & dtConsolidateRefundSummary.Rows(0)("RPC_CACR").ToString & "-" & dtConsolidateRefundSummary.Rows(0)("CUC_NAME").ToString & ")")
                Else
                    result = result.Replace("[Title]", " OUTPATIENT REFUND INVOICE SUMMARY (" & dtConsolidateRefundSummary.Rows(0)("RPC_CACR").ToString & ")")
                End If
                hdncurrency.Value = dtConsolidateRefundSummary.Rows(0)("CURRANCY").ToString
                result = result.Replace("[Payment Type]", dtConsolidateRefundSummary.Rows(0)("RPC_CACR").ToString)
                result = result.Replace("[Refund No]", dtConsolidateRefundSummary.Rows(0)("RO_NO").ToString)
                result = result.Replace("[Doctor]", dtConsolidateRefundSummary.Rows(0)("DOC_NAME").ToString)
                ' CDate parses the stored date text with the current culture. The output is then
                ' fixed to dd/MM/yyyy regardless of server culture.
                result = result.Replace("[Refund Date]", CDate(dtConsolidateRefundSummary.Rows(0)("RFD_DATE").ToString()).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                result = result.Replace("[DOB]", CDate(dtConsolidateRefundSummary.Rows(0)("PTD_DOB").ToString()).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                result = result.Replace("[PatientNo]", dtConsolidateRefundSummary.Rows(0)("PT_NO").ToString)
                result = result.Replace("[Invoiceno]", dtConsolidateRefundSummary.Rows(0)("OP_NO").ToString)

                ' The layout is parsed from the partly filled template. Its [itemList] entry
                ' supplies the field list and the styles used to build the category table below.
                PageLayout = GenFun.GetPrintTable(result)
                printTable = PageLayout.GetPrintTable("[itemList]")

                ' The insurance lookup uses the insurance serial and scheme code of the first
                ' refund row. Either placeholder is blanked when no insurance row exists or its
                ' value is empty.
                dtInsurance = ConsolidateRefund.GetRefundInsurance(dtConsolidateRefundSummary.Rows(0)("INS_SLNO").ToString, dtConsolidateRefundSummary.Rows(0)("SC_CODE").ToString)
                If dtInsurance.Rows.Count > 0 Then
                    If dtInsurance.Rows(0)("INC_DESC").ToString = "" Then
                        result = result.Replace("[Insurance]", String.Empty)
                    Else
                        result = result.Replace("[Insurance]", dtInsurance.Rows(0)("INC_DESC").ToString)

                    End If
                    If dtInsurance.Rows(0)("INS_POLICYNO").ToString = "" Then

                        result = result.Replace("[InsuranceNo]", String.Empty)
                    Else
                        result = result.Replace("[InsuranceNo]", dtInsurance.Rows(0)("INS_POLICYNO").ToString)
                    End If
                Else
                    result = result.Replace("[Insurance]", String.Empty)
                    result = result.Replace("[InsuranceNo]", String.Empty)
                End If

                stringBuilder.AppendLine("<table id='tblproList'  cellspacing='0' cellpadding='2' style='" + printTable.TableStyle + "'>")
                stringBuilder.AppendLine("<thead>")

                stringBuilder.AppendLine("      <tr style='" + printTable.HeaderRowStyle + "' >")
                ' Header cells follow the order of printTable.Fields and include only visible
                ' fields. The item rows below use the same filter, so the columns line up.
                For Each currField As PrintField In printTable.Fields
                    If currField.Visible Then
                        stringBuilder.AppendLine("        <th style='" + currField.HeaderStyle + printTable.HeaderDefaultCellStyle + "'>" + currField.Title + "</th>")
                    End If

                Next
                stringBuilder.AppendLine("      </tr>")
                stringBuilder.AppendLine("     </thead>")
                stringBuilder.AppendLine("     <tbody >")
                Dim dv As DataView = New DataView(dtConsolidateRefundSummary)
                Dim dtCategories As New DataTable

                ' Distinct (PC_CODE, PCC_DESC) pairs give one summary row per category. If one
                ' code appears with two descriptions, it produces two rows, and each row sums
                ' every detail row with that code.
                dtCategories = dv.ToTable(True, "PC_CODE", "PCC_DESC")

                Dim PccCode, pccCode1, pcDesc As String
                Dim prevPccCode As String
                Dim ptPayable As Double

                Consolidateecopay = 0
                prevPccCode = ""
                ' An empty RON_PTPAYABLE counts as 0.
                ptPayable = Convert.ToDouble(IIf(IsDBNull(dtConsolidateRefundSummary.Rows(0)("RON_PTPAYABLE")), 0, dtConsolidateRefundSummary.Rows(0)("RON_PTPAYABLE")))
                For row As Integer = 0 To dtCategories.Rows.Count - 1
                    PccCode = dtCategories.Rows(row)("PC_CODE")
                    pcDesc = dtCategories.Rows(row)("PCC_DESC").ToString.ToUpper()
                    Totalgross = 0
                    Totaldis = 0
                    totalAvalue = 0
                    Dim totaltax As Double = 0
                    ' Inner scan over all detail rows for each category, so the work grows with
                    ' categories times rows. For example, rows (A, net 100), (A, net 50) and (B,
                    ' net 30) give category A a net of 150 and category B a net of 30.
                    For n As Integer = 0 To dtConsolidateRefundSummary.Rows.Count - 1
                        pccCode1 = dtConsolidateRefundSummary.Rows(n)("PC_CODE")

                        If PccCode = pccCode1 Then
                            ' Both branches add the same values, so every row whose PC_CODE
                            ' matches is summed whether or not prevPccCode changed.
                            If prevPccCode <> pccCode1 Then

                                totaltax = totaltax + dtConsolidateRefundSummary.Rows(n)("RFN_TOTTAX")
                                Totaldis = Totaldis + Convert.ToDecimal(dtConsolidateRefundSummary.Rows(n)("RFN_DISAMT").ToString)
                                Totalgross = Totalgross + Convert.ToDecimal(dtConsolidateRefundSummary.Rows(n)("GROAMT").ToString)
                                totalAvalue = totalAvalue + Convert.ToDecimal(dtConsolidateRefundSummary.Rows(n)("RFN_NETAMT").ToString)
                                Totalrtdeduct = Totalrtdeduct + Convert.ToDecimal(dtConsolidateRefundSummary.Rows(n)("RPN_RTDEDUCT").ToString)
                                TotalrtCoPayment = TotalrtCoPayment + Convert.ToDecimal(dtConsolidateRefundSummary.Rows(n)("RPN_RTCOPAYMENT").ToString)
                                ' The insured-or-scheme test reads row 0, so it gives the same
                                ' answer for every row. When it passes, net amounts of rows whose
                                ' RPC_SCHEME is not "Y" go into the non-insured total. For
                                ' example, a net of 100 with "Y" and a net of 40 with "N" add 40.
                                If (dtConsolidateRefundSummary.Rows(0)("INS_SLNO").ToString <> "") Or (dtConsolidateRefundSummary.Rows(0)("SC_CODE").ToString <> "") Then


                                    If dtConsolidateRefundSummary.Rows(n)("RPC_SCHEME").ToString <> "Y" Then
                                        Consolidateecopay = Consolidateecopay + Convert.ToDecimal(dtConsolidateRefundSummary.Rows(n)("RFN_NETAMT").ToString)
                                    End If
                                End If
                                prevPccCode = dtConsolidateRefundSummary.Rows(n)("PC_CODE").ToString

                            Else
                                totaltax = totaltax + dtConsolidateRefundSummary.Rows(n)("RFN_TOTTAX")
                                Totaldis = Totaldis + Convert.ToDecimal(dtConsolidateRefundSummary.Rows(n)("RFN_DISAMT").ToString)
                                Totalgross = Totalgross + Convert.ToDecimal(dtConsolidateRefundSummary.Rows(n)("GROAMT").ToString)
                                totalAvalue = totalAvalue + Convert.ToDecimal(dtConsolidateRefundSummary.Rows(n)("RFN_NETAMT").ToString)
                                Totalrtdeduct = Totalrtdeduct + Convert.ToDecimal(dtConsolidateRefundSummary.Rows(n)("RPN_RTDEDUCT").ToString)
                                TotalrtCoPayment = TotalrtCoPayment + Convert.ToDecimal(dtConsolidateRefundSummary.Rows(n)("RPN_RTCOPAYMENT").ToString)
                                If (dtConsolidateRefundSummary.Rows(0)("INS_SLNO").ToString <> "") Or (dtConsolidateRefundSummary.Rows(0)("SC_CODE").ToString <> "") Then


                                    If dtConsolidateRefundSummary.Rows(n)("RPC_SCHEME").ToString <> "Y" Then
                                        Consolidateecopay = Consolidateecopay + Convert.ToDecimal(dtConsolidateRefundSummary.Rows(n)("RFN_NETAMT").ToString)
                                    End If
                                End If
                                prevPccCode = dtConsolidateRefundSummary.Rows(n)("PC_CODE").ToString
                            End If

                        End If

                    Next n
                    ' One table row is written per category, after its sums are complete.
                    stringBuilder.AppendLine("<tr style='" + printTable.ItemRowStyle + "' >")

                    For Each currField As PrintField In printTable.Fields
                        If currField.Visible Then

                            ' Cells are chosen by field Id. The category sums feed the Gross,
                            ' Discount, NetAmount and Tax columns.
                            Select Case currField.Id
                                Case "Description"
                                    ' Angle brackets in the description are escaped, so a category
                                    ' name cannot open HTML tags in the printed table.
                                    stringBuilder.AppendLine("<td style='" + currField.ItemStyle + printTable.ItemDefaultCellStyle + "'>" + pcDesc.Replace("<", "&lt;").Replace(">", "&gt;") + "</td>")
                                Case "Gross"
                                    ' FormatNumber uses decimalCount decimals and no digit
                                    ' grouping. For example, 1234.5 with decimalCount 2 prints as
                                    ' "1234.50".
                                    stringBuilder.AppendLine("<td style='" + currField.ItemStyle + printTable.ItemDefaultCellStyle + "'>" + FormatNumber(Totalgross, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False) + "</td>")
                                Case "Discount"
                                    stringBuilder.AppendLine("<td style='" + currField.ItemStyle + printTable.ItemDefaultCellStyle + "'>" + FormatNumber(Totaldis, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False) + "</td>")
                                Case "NetAmount"
                                    stringBuilder.AppendLine("<td style='" + currField.ItemStyle + printTable.ItemDefaultCellStyle + "'>" + FormatNumber(totalAvalue, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False) + "</td>")
                                Case "Tax"
                                    stringBuilder.AppendLine("<td style='" + currField.ItemStyle + printTable.ItemDefaultCellStyle + "'>" + FormatNumber(totaltax, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False) + "</td>")
                            End Select
                        End If

                    Next
                    stringBuilder.AppendLine("</tr>")
                Next
                stringBuilder.AppendLine("</tbody></table>")

                If dtConsolidateRefundSummary.Rows(0)("RON_GROSS").ToString <> "" Then
                    result = result.Replace("[GrossAmt]", FormatNumber(IIf(Not (Convert.ToDouble(dtConsolidateRefundSummary.Rows(0)("RON_GROSS")) = 0), dtConsolidateRefundSummary.Rows(0)("RON_GROSS"), 0), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False))
                Else
                    result = result.Replace("[GrossAmt]", FormatNumber(Convert.ToDouble(0), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False))
                End If
                If dtConsolidateRefundSummary.Rows(0)("RON_TOTTAX").ToString <> "" Then
                    result = result.Replace("[Taxtotal]", FormatNumber(IIf(Not (Convert.ToDouble(dtConsolidateRefundSummary.Rows(0)("RON_TOTTAX")) = 0), dtConsolidateRefundSummary.Rows(0)("RON_TOTTAX"), 0), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False))
                Else
                    result = result.Replace("[Taxtotal]", FormatNumber(Convert.ToDouble(0), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False))
                End If
                If dtConsolidateRefundSummary.Rows(0)("RON_DISCOUNT").ToString <> "" Then
                    result = result.Replace("[Discount]", FormatNumber(IIf(Not (Convert.ToDouble(dtConsolidateRefundSummary.Rows(0)("RON_DISCOUNT")) = 0), dtConsolidateRefundSummary.Rows(0)("RON_DISCOUNT"), 0), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False))
                Else
                    result = result.Replace("[Discount]", FormatNumber(Convert.ToDouble(0), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False))
                End If
                If dtConsolidateRefundSummary.Rows(0)("RON_NETAMT").ToString <> "" Then
                    result = result.Replace("[NetAmt]", FormatNumber(IIf(Not (Convert.ToDouble(dtConsolidateRefundSummary.Rows(0)("RON_NETAMT")) = 0), dtConsolidateRefundSummary.Rows(0)("RON_NETAMT"), 0), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False))
                Else
                    result = result.Replace("[NetAmt]", FormatNumber(Convert.ToDouble(0), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False))
                End If
                If dtConsolidateRefundSummary.Rows(0)("RON_TOTDEDUCT").ToString <> "" Then
                    result = result.Replace("[DeductAmt]", FormatNumber(IIf(Not (Convert.ToDouble(dtConsolidateRefundSummary.Rows(0)("RON_TOTDEDUCT")) = 0), dtConsolidateRefundSummary.Rows(0)("RON_TOTDEDUCT"), 0), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False))
                Else
                    result = result.Replace("[DeductAmt]", FormatNumber(Convert.ToDouble(0), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False))

                End If
                If dtConsolidateRefundSummary.Rows(0)("RON_TOTCOPAYMENT").ToString <> "" Then
                    result = result.Replace("[CopaymentAmt]", FormatNumber(IIf(Not (Convert.ToDouble(dtConsolidateRefundSummary.Rows(0)("RON_TOTCOPAYMENT")) = 0), dtConsolidateRefundSummary.Rows(0)("RON_TOTCOPAYMENT"), 0), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False))
                Else
                    result = result.Replace("[CopaymentAmt]", FormatNumber(Convert.ToDouble(0), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False))

                End If
                ' Non-insured amount is the sum built in the category loop. It stays zero when row
                ' 0 has neither an insurance serial nor a scheme code.
                result = result.Replace("[NoninsuredAmt]", FormatNumber(Consolidateecopay, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False))
                If dtConsolidateRefundSummary.Rows(0)("RON_PTPAYABLE").ToString <> "" Then
                    result = result.Replace("[PatientPayable]", FormatNumber(IIf(Not (Convert.ToDouble(dtConsolidateRefundSummary.Rows(0)("RON_PTPAYABLE")) = 0), dtConsolidateRefundSummary.Rows(0)("RON_PTPAYABLE"), 0), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False))
                Else
                    result = result.Replace("[PatientPayable]", FormatNumber(Convert.ToDouble(0), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False))
                End If

                Dim claimedAmountWords As String = ""
                Dim amountclaimed As Double

                ' An empty RON_CREDIT counts as 0.
                amountclaimed = IIf(Not (Convert.ToDouble(IIf(IsDBNull(dtConsolidateRefundSummary.Rows(0)("RON_CREDIT")), 0, dtConsolidateRefundSummary.Rows(0)("RON_CREDIT"))) = 0), dtConsolidateRefundSummary.Rows(0)("RON_CREDIT"), 0)
                result = result.Replace("[AmtClaimed]", FormatNumber(amountclaimed, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False))
                ' These placeholders are always cleared, and the other amount is always printed as
                ' a formatted zero.
                result = result.Replace("[Billother]", "")
                result = result.Replace("[BillOtherAmt]", FormatNumber(Convert.ToDouble(0), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False))

                ' A zero amount prints as "NIL" instead of being passed to NumberToWords. Any
                ' other amount is spelled out using the currency names read earlier.
                If amountclaimed = 0 Then
                    claimedAmountWords = "NIL"
                Else
                    claimedAmountWords = GenFun.NumberToWords(amountclaimed, decimalCount, strDefaultCurrency, strCoinNotation, "")
                End If
                Dim patientPayableWords As String = ""
                Dim Patientpayableamount As Double
                ' The patient payable value from before the category loop is spelled out the same
                ' way, with zero giving "NIL".
                Patientpayableamount = ptPayable
                If Patientpayableamount = 0 Then
                    patientPayableWords = "NIL"
                Else
                    patientPayableWords = GenFun.NumberToWords(Patientpayableamount, decimalCount, strDefaultCurrency, strCoinNotation, "")
                End If
                result = result.Replace("[ClaimedAmtWords]", claimedAmountWords)
                result = result.Replace("[PatientPaywords]", patientPayableWords)
                ' The category table goes in after the amount placeholders are filled. A
                ' description containing text such as "[Discount]" is therefore left unchanged.
                result = result.Replace("[item List]", stringBuilder.ToString())
                ' Today's date is turned into a string by implicit conversion, so its format
                ' follows the server's current culture, unlike the dd/MM/yyyy dates above.
                result = result.Replace("[PrintDate]", System.DateTime.Today)
                result = result.Replace("[Username]", Session("UserName").ToString)
                ' Remarks get the same angle-bracket escaping as category descriptions before they
                ' go into the template.
                result = result.Replace("[Remarks]", dtConsolidateRefundSummary.Rows(0)("OPC_REMARKS").ToString.Replace("<", "&lt;").Replace(">", "&gt;"))
                result = result.Replace("[Counter]", Session("CounterName").ToString)
                result = result.Replace("[InvioceDatetime]", CDate(dtConsolidateRefundSummary.Rows(0)("RFD_DATE").ToString()).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))

                Dim pdfGenerator As New Cylaza.Mediware.PdfGenerator.PDFGenerator
                pdfGenerator.SourceHtmlString = result
                ' The file name is "RES_" followed by the current time as
                ' day_month_year_hour_minute_second, giving distinct names for prints made at
                ' different seconds.
                Dim pdfFilename As String = "RES_" & DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf"
                Response.ContentType = "application/pdf"
                ' An inline content-disposition asks the browser to show the PDF rather than
                ' download it.
                Response.AddHeader("content-disposition", "inline;filename=" + pdfFilename)
                Response.BinaryWrite(pdfGenerator.GeneratePdfDocument(True))
                ' PDF generator errors do not throw. They are logged together with the full HTML
                ' source, and the bytes already written to the response are sent as they are.
                If pdfGenerator.ErrorString <> "" Then
                    GenFun.AddToLogFile("PrintConsolidateBill ; Method Name : " + Reflection.MethodBase.GetCurrentMethod().Name + ", Exception Name: " + pdfGenerator.ErrorString, Nothing, "", "")
                    GenFun.AddToLogFile("PrintConsolidateBill ; Method Name : " + Reflection.MethodBase.GetCurrentMethod().Name + ", Html Content: " + result, Nothing, "", "")
                End If
                pdfGenerator.DebugMode = False
            End If

        Catch ex As Exception

            ' Any exception ends the method and is only logged with the request URL. If it happens
            ' before BinaryWrite, the response carries no PDF.
            GenFun.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try

    End Sub

End Class
