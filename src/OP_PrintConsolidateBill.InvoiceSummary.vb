' Builds the summary invoice for a consolidated outpatient bill as a PDF and streams it inline to
' the browser. It reads the OPSummaryInvoice.html template, fills its bracketed placeholders from
' the bill's print rows, and builds the item table from the template's own [InvoiceDetails] column
' definition. Header and total fields come from the first row; each row gives one line item. For
' credit bills it adds insurance rows, and it adds a payment-mode split when the template asks for
' one. After the PDF is written, the bill is marked as printed under the "S" code, which the
' duplicate-label check reads on later prints.
Imports System.Web
Imports Cylaza.Mediware.CAS.Domain
Imports System.Text
Imports Cylaza.Mediware.PdfGenerator

Partial Class OP_PrintConsolidateBill
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' opcslno keys every data fetch in this method, and flag is passed only to
    ''' GetConsolidatedPrintPatient. Nothing is returned: output is either PDF bytes in the Response
    ''' or the DivNoContent panel when no rows exist. Exceptions are logged and not rethrown.
    ''' </summary>
    Private Sub PrintSummaryInvoice(ByVal opcslno As String, Optional ByVal flag As String = "")
        Dim DtCurr As DataTable
        Dim Htmlcontent As String = ""
        Dim GenFun As New GenFunction
        Dim HasInsurance As Boolean
        ' Sums rpn_notinsured over all item rows, but only when the bill has insurance or a
        ' scheme; otherwise [NoninsuredAmt] prints zero.
        Dim notInsuredAmt As Double = 0
        Dim HasScheme As Boolean
        Dim PtPayable As Double = 0
        Dim claimedAmount As Double = 0
        Dim opBillBll As New OPBillBLL
        Dim regBll As New RegistrationBLL
        Dim tblsb As New StringBuilder
        tblsb.Append("")
        Dim dtPrint As New DataTable
        Dim printCounter As Integer = 0
        Dim OpVatEnabled As String
        Dim InsuranceDetails As New StringBuilder
        Try
            spTitle.InnerText = ""
            ' The template is read whole and HTML-decoded, so entity-encoded markup in the file
            ' becomes literal text before placeholders are replaced.
            Dim path As String = Server.MapPath("~") & "\Html\"
            Dim fl As New IO.FileInfo(path & "OPSummaryInvoice.html")
            Dim reader As IO.StreamReader = fl.OpenText
            Htmlcontent = Server.HtmlDecode(reader.ReadToEnd())
            reader.Close()


            ''Hospital Info
            GenFun.HospitalInformation(Htmlcontent, "")
            Dim dtmenuright As DataTable = regBll.Getauthright()

            ' Header values (patient, totals, user, counter) are always read from row 0, while
            ' item columns are read per row in the table loop below.
            dtPrint = opBillBll.GetConsolidatedPrintPatient(opcslno, flag)
            ' Any value other than "N" counts as enabled; it controls the Customer Reg. No cells
            ' and whether the tax and cess totals come from the data or print as zero.
            OpVatEnabled = opBillBll.GetVatEnabledFlag(HttpContext.Current.Session("HoCode").ToString())
            Dim prtTableCollection As New PrintTableList
            Dim prtdatatable As New PrintTable
            ' The parsed definition for [InvoiceDetails] supplies the table styles and the ordered
            ' field list; the same token is later replaced by the generated table.
            prtTableCollection = GenFun.GetPrintTable(Htmlcontent)
            prtdatatable = prtTableCollection.GetPrintTable("[InvoiceDetails]")
            ' Currency and coin names feed the amount-in-words text; both stay empty when no
            ' currency row exists.
            DtCurr = opBillBll.GetCurrencyAsDt
            Dim decCurr As String = ""
            Dim coinNotation As String = ""
            If DtCurr.Rows.Count > 0 Then
                decCurr = DtCurr.Rows(0)("CURRANCY") & ""
                coinNotation = DtCurr.Rows(0)("COINNOTATION") & ""
            End If
            ' An empty result skips the whole fill-and-print path and only shows DivNoContent, so
            ' no PDF is sent and the print is not recorded.
            If dtPrint.Rows.Count > 0 Then
                ' Either flag switches on the not-insured accumulation in the item loop.
                If Not IsDBNull(dtPrint.Rows(0)("INS_SLNO")) Then
                    HasInsurance = True
                End If
                If Not IsDBNull(dtPrint.Rows(0)("SC_CODE")) Then
                    HasScheme = True
                End If
                Htmlcontent = Htmlcontent.Replace("[Mh_Code]", Session("HoCode").ToString())
                Htmlcontent = Htmlcontent.Replace("[PatientNo]", dtPrint.Rows(0)("PT_NO").ToString)
                Htmlcontent = Htmlcontent.Replace("[PatientName]", dtPrint.Rows(0)("PTC_NAME").ToString)
                Htmlcontent = Htmlcontent.Replace("[Age/Sex]", dtPrint.Rows(0)("Age").ToString)
                Htmlcontent = Htmlcontent.Replace("[DOB]", GenFun.GetDateString(CDate(dtPrint.Rows(0)("PTD_DOB").ToString), "dd/MM/yyyy"))
                ' A comma is used only when both address lines are non-empty; otherwise the two
                ' are joined directly, so "12 Main St" and "" give "12 Main St".
                If dtPrint.Rows(0)("ptc_loadd1").ToString() <> "" And dtPrint.Rows(0)("PTC_LOADD2").ToString() <> "" Then
                    Htmlcontent = Htmlcontent.Replace("[Address]", dtPrint.Rows(0)("PTC_LOADD1").ToString() + "," + dtPrint.Rows(0)("PTC_LOADD2").ToString())
                Else
                    Htmlcontent = Htmlcontent.Replace("[Address]", dtPrint.Rows(0)("PTC_LOADD1").ToString() + dtPrint.Rows(0)("PTC_LOADD2").ToString())
                End If
                Htmlcontent = Htmlcontent.Replace("[InvoiceNo]", dtPrint.Rows(0)("OP_NO").ToString)
                Htmlcontent = Htmlcontent.Replace("[BillDate]", GenFun.GetDateString(CDate(dtPrint.Rows(0)("opd_date").ToString), "dd/MM/yyyy"))
                Htmlcontent = Htmlcontent.Replace("[NationalID]", dtPrint.Rows(0)("NATIONALID").ToString)

                hdncurrency.Value = dtPrint.Rows(0)("CURRANCY").ToString

                Dim dtMenuRigts As New DataTable
                Dim ouUser As New Cylaza.Mediware.CAS.Domain.MenuBLL
                Dim AllowPrintOriginal As Boolean = False
                ' Menu rights of the current session user for the OP module decide whether the
                ' duplicate label applies.
                dtMenuRigts = ouUser.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "OP", "S", "")

                ' Users holding this menu item never get the "Duplicate Bill" label, whatever the
                ' print count.
                If dtMenuRigts.Select("CMENU_UNIQUEID='ALLOW_ORIGINAL_CONSOLIDATE_PRINT'", "").Length > 0 Then
                    AllowPrintOriginal = True
                End If
                If Not AllowPrintOriginal Then
                    ' The count is read before this print is recorded at the end. A count of 0 or
                    ' 1 prints no label, and 2 or more prints "Duplicate Bill".
                    Dim REPCOUNT As Integer = opBillBll.GetPrintCount(opcslno, "S")
                    If REPCOUNT > 1 Then
                        Htmlcontent = Htmlcontent.Replace("[DuplicateBill]", "Duplicate Bill")
                    Else
                        Htmlcontent = Htmlcontent.Replace("[DuplicateBill]", "")
                    End If
                Else
                    Htmlcontent = Htmlcontent.Replace("[DuplicateBill]", "")
                End If
                ' Credit bills show the customer after the type, as "Credit-" followed by
                ' CUC_NAME; other types print the raw opccacr value.
                If dtPrint.Rows(0)("opccacr").ToString = "Credit" Then
                    Htmlcontent = Htmlcontent.Replace("[Paymenttype]", dtPrint.Rows(0)("opccacr").ToString + "-" + dtPrint.Rows(0)("CUC_NAME").ToString)
                Else
                    Htmlcontent = Htmlcontent.Replace("[Paymenttype]", dtPrint.Rows(0)("opccacr").ToString)

                End If
                Htmlcontent = Htmlcontent.Replace("[InvoiceDate]", GenFun.GetDateString(CDate(dtPrint.Rows(0)("opd_date").ToString), "dd/MM/yyyy"))
                ' Same date column as InvoiceDate, formatted as a 12-hour time with AM/PM.
                Htmlcontent = Htmlcontent.Replace("[InvoiceTime]", GenFun.GetDateString(CDate(dtPrint.Rows(0)("OPD_DATE")), "hh:mm:ss tt"))
                Htmlcontent = Htmlcontent.Replace("[VisitDate]", GenFun.GetDateString(CDate(dtPrint.Rows(0)("visitdate").ToString), "dd/MM/yyyy"))
                Htmlcontent = Htmlcontent.Replace("[Doctor]", dtPrint.Rows(0)("DOC_NAME").ToString)

                ' Only the exact value "C" marks the bill as cancelled.
                If dtPrint.Rows(0)("opn_cancel").ToString = "C" Then
                    Htmlcontent = Htmlcontent.Replace("[Cancel]", "Cancelled")
                Else
                    Htmlcontent = Htmlcontent.Replace("[Cancel]", "  ")

                End If

                Htmlcontent = Htmlcontent.Replace("[InvoiceType]", dtPrint.Rows(0)("opccacr").ToString)
                ' Insurance rows are emitted only for Credit bills, with empty cells where
                ' insurer, policy number or policy name is blank.
                If dtPrint.Rows(0)("opccacr").ToString = "Credit" Then
                    InsuranceDetails.AppendLine("<tr>")
                    InsuranceDetails.AppendLine("<td>Insurance</td>")
                    If dtPrint.Rows(0)("INC_DESC").ToString <> "" Then
                        InsuranceDetails.AppendLine("<td colspan='3'><b>" + dtPrint.Rows(0)("INC_DESC").ToString + "</b></td> ")
                    Else
                        InsuranceDetails.AppendLine("<td colspan='3'></td> ")
                    End If
                    InsuranceDetails.AppendLine("<td> Policy/Card No</td>")
                    If dtPrint.Rows(0)("INS_POLICYNO").ToString <> "" Then
                        InsuranceDetails.AppendLine("<td><b>" + dtPrint.Rows(0)("INS_POLICYNO").ToString + "</b></td>")
                    Else
                        InsuranceDetails.AppendLine("<td></td>")
                    End If
                    InsuranceDetails.AppendLine("</tr>")
                    InsuranceDetails.AppendLine("<tr>")
                    InsuranceDetails.AppendLine("<td> Policy Name</td>")
                    If dtPrint.Rows(0)("poc_name").ToString <> "" Then
                        InsuranceDetails.AppendLine("<td colspan='3'><b>" + dtPrint.Rows(0)("poc_name").ToString + "</b></td>")
                    Else
                        InsuranceDetails.AppendLine("<td colspan='3'></td>")
                    End If
                    ' With VAT disabled, empty cells take the place of the customer registration
                    ' label and value.
                    If OpVatEnabled <> "N" Then
                        InsuranceDetails.AppendLine("<td>Customer Reg. No</td>")
                        InsuranceDetails.AppendLine("<td><b>" + dtPrint.Rows(0)("Cuc_Gstin").ToString + "</b></td>")
                    Else
                        InsuranceDetails.AppendLine("<td></td>")
                        InsuranceDetails.AppendLine("<td></td>")
                        InsuranceDetails.AppendLine("<td></td>")
                    End If
                    InsuranceDetails.AppendLine("</tr>")
                Else
                    ' Non-credit bills replace [InsuranceDetails] with empty text.
                    InsuranceDetails.AppendLine("")
                End If
                Htmlcontent = Htmlcontent.Replace("[InsuranceDetails]", InsuranceDetails.ToString())
                'Staff Credit
                Dim employeeId As String = CType(IIf(IsDBNull(dtPrint.Rows(0)("EmployeeID")), "", dtPrint.Rows(0)("EmployeeID")), String)
                If employeeId <> "" Then
                    Htmlcontent = Htmlcontent.Replace("[StaffCredit]", "Employee Name")
                    Htmlcontent = Htmlcontent.Replace("[StaffName]", CType(IIf(IsDBNull(dtPrint.Rows(0)("EmpName")), "", dtPrint.Rows(0)("EmpName")), String))
                Else
                    Htmlcontent = Htmlcontent.Replace("[StaffCredit]", "")
                    Htmlcontent = Htmlcontent.Replace("[StaffName]", "")
                End If


                ' Each header and body cell style is the field's own style followed by the table's
                ' default cell style, joined into one style attribute.
                tblsb.AppendLine("<table id='tblproList'  cellspacing='0' cellpadding='2' style='" & prtdatatable.TableStyle & "'>")

                tblsb.AppendLine("<thead>")

                tblsb.AppendLine("      <tr style='" & prtdatatable.HeaderRowStyle & "' >")
                ' Header cells follow the field order of the template definition, and only visible
                ' fields are included.
                For Each col As PrintField In prtdatatable.Fields
                    If col.Visible = True Then
                        tblsb.AppendLine("        <th style='" & col.HeaderStyle & prtdatatable.HeaderDefaultCellStyle & "'>" & col.Title & "</th>")
                    End If
                Next
                tblsb.AppendLine("      </tr>")
                tblsb.AppendLine("     </thead>")
                tblsb.AppendLine("     <tbody >")
                ' printCounter starts at 0 and rises once per item row, giving the 1-based serial
                ' for the Sl# column.
                For i As Integer = 0 To dtPrint.Rows.Count - 1
                    printCounter = printCounter + 1
                    tblsb.AppendLine("<tr style='" & prtdatatable.ItemRowStyle & "' >")
                    For Each col As PrintField In prtdatatable.Fields
                        If col.Visible = True Then
                            ' A visible field whose Id matches none of these cases gets a header
                            ' cell but no body cell.
                            Select Case col.Id
                                Case "Sl#"
                                    tblsb.AppendLine("<td style='" + col.ItemStyle + prtdatatable.ItemDefaultCellStyle + "'>" & printCounter & "</td>")
                                Case "Description"
                                    ' Only the description has angle brackets escaped before it is
                                    ' placed in the HTML.
                                    tblsb.AppendLine("<td style='" + col.ItemStyle + prtdatatable.ItemDefaultCellStyle + "'>" + dtPrint.Rows(i)("PCC_DESC").ToString().Replace("<", "&lt;").Replace(">", "&gt;") + "</td>")
                                Case "Gross"
                                    ' decimalCount is the hospital's decimal count
                                    ' (HospitalDecimal), set in Page_Load.
                                    tblsb.AppendLine("<td style='" + col.ItemStyle + prtdatatable.ItemDefaultCellStyle + "'>" + FormatNumber(Convert.ToDouble(dtPrint.Rows(i)("GROSS")), Convert.ToInt32(decimalCount), , , False) + "</td>")
                                Case "Discount"
                                    tblsb.AppendLine("<td style='" + col.ItemStyle + prtdatatable.ItemDefaultCellStyle + "'>" + FormatNumber(Convert.ToDouble(dtPrint.Rows(i)("opdn_discount")), Convert.ToInt32(decimalCount), , , False) + "</td>")
                                Case "NetAmount"
                                    ' FormatNumber is called with digit grouping off, so 1234.5
                                    ' with decimalCount 2 prints "1234.50".
                                    tblsb.AppendLine("<td style='" + col.ItemStyle + prtdatatable.ItemDefaultCellStyle + "'>" + FormatNumber(Convert.ToDouble(dtPrint.Rows(i)("NET")), Convert.ToInt32(decimalCount), , , False) + "</td>")
                                Case "Tax"
                                    ' Tax and cess each add their two columns per row, so Taxch 5
                                    ' and Taxcr 2.5 print "7.50" at two decimals.
                                    tblsb.AppendLine("<td style='" + col.ItemStyle + prtdatatable.ItemDefaultCellStyle + "'>" + FormatNumber(Convert.ToDouble(dtPrint.Rows(i)("Taxch")) + Convert.ToDouble(dtPrint.Rows(i)("Taxcr")), Convert.ToInt32(decimalCount), , , False) + "</td>")
                                Case "Cess"
                                    tblsb.AppendLine("<td style='" + col.ItemStyle + prtdatatable.ItemDefaultCellStyle + "'>" + FormatNumber(Convert.ToDouble(dtPrint.Rows(i)("Cessch")) + Convert.ToDouble(dtPrint.Rows(i)("Cesscr")), Convert.ToInt32(decimalCount), , , False) + "</td>")

                            End Select
                        End If
                    Next
                    tblsb.AppendLine("</tr>")
                    ' Example: rows with rpn_notinsured 10, 0 and 5.5 give notInsuredAmt 15.5 for
                    ' [NoninsuredAmt].
                    If HasInsurance = True Or HasScheme = True Then
                        notInsuredAmt = notInsuredAmt + Convert.ToDouble(dtPrint.Rows(i)("rpn_notinsured").ToString)
                    End If
                Next
                tblsb.AppendLine("        </tbody></table>")
                Htmlcontent = Htmlcontent.Replace("[InvoiceDetails]", tblsb.ToString())
                ' A null round-off prints as zero at the hospital's decimal count instead of
                ' failing the conversion.
                If Not IsDBNull(dtPrint.Rows(0)("opn_round")) Then
                    Htmlcontent = Htmlcontent.Replace("[RoundOff]", FormatNumber(Convert.ToDouble(dtPrint.Rows(0)("opn_round").ToString), Convert.ToInt32(decimalCount), , , False))
                Else
                    Htmlcontent = Htmlcontent.Replace("[RoundOff]", FormatNumber(0.0, Convert.ToInt32(decimalCount), , , False))
                End If

                ' These totals convert the column's text to Double, so a null value becomes an
                ' empty string and throws. The outer catch then logs it, and no PDF is sent.
                Htmlcontent = Htmlcontent.Replace("[GrossAmt]", FormatNumber(Convert.ToDouble(dtPrint.Rows(0)("opn_gross").ToString), Convert.ToInt32(decimalCount), , , False))
                Htmlcontent = Htmlcontent.Replace("[Discount]", FormatNumber(Convert.ToDouble(dtPrint.Rows(0)("OPN_dISCOUNT").ToString), Convert.ToInt32(decimalCount), , , False))
                Htmlcontent = Htmlcontent.Replace("[Refund]", FormatNumber(Convert.ToDouble(dtPrint.Rows(0)("OPN_REFUND").ToString), Convert.ToInt32(decimalCount), , , False))
                Htmlcontent = Htmlcontent.Replace("[NetAmt]", FormatNumber(Convert.ToDouble(dtPrint.Rows(0)("opn_netamt").ToString), Convert.ToInt32(decimalCount), , , False))
                Htmlcontent = Htmlcontent.Replace("[DeductAmt]", FormatNumber(Convert.ToDouble(dtPrint.Rows(0)("RPN_DEDUCT").ToString), Convert.ToInt32(decimalCount), , , False))
                Htmlcontent = Htmlcontent.Replace("[CopaymentAmt]", FormatNumber(Convert.ToDouble(dtPrint.Rows(0)("RPN_COPAYMENT").ToString), Convert.ToInt32(decimalCount), , , False))
                Htmlcontent = Htmlcontent.Replace("[NoninsuredAmt]", FormatNumber(notInsuredAmt, Convert.ToInt32(decimalCount), , , False))
                Htmlcontent = Htmlcontent.Replace("[AmtClaimed]", FormatNumber(Convert.ToDouble(dtPrint.Rows(0)("OPN_cREDIT").ToString), Convert.ToInt32(decimalCount), , , False))
                Htmlcontent = Htmlcontent.Replace("[LessAdv]", FormatNumber(Convert.ToDouble(dtPrint.Rows(0)("opn_advance").ToString), Convert.ToInt32(decimalCount), , , False))
                PtPayable = Convert.ToDouble(dtPrint.Rows(0)("RPN_PTPAYABLE").ToString)
                Htmlcontent = Htmlcontent.Replace("[PatientPayable]", FormatNumber(Convert.ToDouble(dtPrint.Rows(0)("RPN_PTPAYABLE").ToString), Convert.ToInt32(decimalCount), , , False))
                Dim dInWords As String = ""
                ' The absolute value is used for the words, so a payable of -150 is worded as 150
                ' while [PatientPayable] keeps the sign; zero gives "NIL".
                PtPayable = Math.Abs(Convert.ToDouble(dtPrint.Rows(0)("RPN_PTPAYABLE").ToString))
                If PtPayable = 0 Then
                    dInWords = "NIL"
                Else
                    dInWords = GenFun.NumberToWords(PtPayable, Convert.ToInt32(decimalCount), decCurr, coinNotation, "")
                End If

                Htmlcontent = Htmlcontent.Replace("[PatientPaywords]", dInWords)
                ' VAT-disabled bills print zero tax and cess totals regardless of the stored
                ' TOTTAX and Totcess.
                If OpVatEnabled <> "N" Then
                    Htmlcontent = Htmlcontent.Replace("[Taxtotal]", FormatNumber(Convert.ToDouble(dtPrint.Rows(0)("TOTTAX").ToString), Convert.ToInt32(decimalCount), , , False))
                    Htmlcontent = Htmlcontent.Replace("[Cesstotal]", FormatNumber(Convert.ToDouble(dtPrint.Rows(0)("Totcess").ToString), Convert.ToInt32(decimalCount), , , False))
                Else
                    Htmlcontent = Htmlcontent.Replace("[Taxtotal]", FormatNumber(0, Convert.ToInt32(decimalCount), , , False))
                    Htmlcontent = Htmlcontent.Replace("[Cesstotal]", FormatNumber(0, Convert.ToInt32(decimalCount), , , False))
                End If
                ' Same treatment as the patient payable: OPN_cREDIT gives the signed [AmtClaimed]
                ' figure, and its absolute value drives the words, with "NIL" for zero.
                claimedAmount = Math.Abs(Convert.ToDouble(dtPrint.Rows(0)("OPN_cREDIT").ToString))
                Dim claimedAmtWords As String = ""
                If claimedAmount = 0 Then
                    claimedAmtWords = "NIL"
                Else
                    claimedAmtWords = GenFun.NumberToWords(claimedAmount, Convert.ToInt32(decimalCount), decCurr, coinNotation, "")
                End If

                Htmlcontent = Htmlcontent.Replace("[ClaimedAmtWords]", claimedAmtWords)

                Htmlcontent = Htmlcontent.Replace("[Counter]", dtPrint.Rows(0)("CNC_DESC").ToString)

                Htmlcontent = Htmlcontent.Replace("[Username]", dtPrint.Rows(0)("USC_NAME").ToString)
                ' The placeholder is spelled as the template has it; the value is the time of
                ' printing, not the bill date.
                Htmlcontent = Htmlcontent.Replace("[InvioceDatetime]", GenFun.GetLocalTime(Date.Now, "dd/MM/yyyy hh:mm:ss tt"))
                Htmlcontent = Htmlcontent.Replace("[Remarks]", dtPrint.Rows(0)("opc_desc").ToString)
                ' The split section is filled only when the marker comment is found past the first
                ' character of the template; otherwise both split tokens are blanked.
                If Htmlcontent.IndexOf("<!--[PaymentSplit]-->") > 0 Then
                    Dim PaySplit As String = ""
                    Dim dtSplitup As New DataTable
                    Dim Tblpayslitup As String = ""
                    ' Only row 0 of the payment-mode result is read.
                    dtSplitup = opBillBll.GetPaymentModewiseAmount(opcslno)

                    If dtSplitup.Rows.Count > 0 Then
                        ' The table is built only when some non-cash amount exists (bank, credit
                        ' and cheque totalling above zero, or a card amount) and there is a cash
                        ' amount, a BP_code, or a hospital bank code with a positive card amount.
                        ' Otherwise the table and list stay empty and both tokens are cleared.
                        If ((Val(dtSplitup.Rows(0)("Bank").ToString) + Val(dtSplitup.Rows(0)("credit").ToString) + Val(dtSplitup.Rows(0)("cheque").ToString) > 0) Or Val(dtSplitup.Rows(0)("card").ToString)) AndAlso (Val(dtSplitup.Rows(0)("cash").ToString) > 0 Or dtSplitup.Rows(0)("BP_code").ToString <> "" Or dtSplitup.Rows(0)("OPC_HOSBKCCODE").ToString <> "" And Val(dtSplitup.Rows(0)("card").ToString) > 0) Then
                            Tblpayslitup = "<table id='tblpayslitup' cellspacing='0' cellpadding='2'>"
                            If Val(dtSplitup.Rows(0)("cash").ToString) > 0 Then
                                Tblpayslitup = Tblpayslitup + "<tr>"
                                Tblpayslitup = Tblpayslitup + "<td>Cash</td>"
                                Tblpayslitup = Tblpayslitup + "<td>" + FormatNumber(Val(dtSplitup.Rows(0)("cash").ToString), Convert.ToInt32(decimalCount), , , TriState.UseDefault) + "</td>"
                                Tblpayslitup = Tblpayslitup + "</tr>"
                                ' PaySplit collects the shown modes as a comma-separated list, such
                                ' as "Cash,<pay type>", and feeds [PaySplit].
                                PaySplit = PaySplit + "Cash"
                            End If
                            ' The bank, credit and cheque amounts are summed into one row labelled
                            ' with BKC_DESC, falling back to BPC_PAYTYPES when that is empty.
                            If dtSplitup.Rows(0)("BP_code").ToString <> "" Then
                                If (Val(dtSplitup.Rows(0)("Bank").ToString) + Val(dtSplitup.Rows(0)("credit").ToString) + Val(dtSplitup.Rows(0)("cheque").ToString)) > 0 Then
                                    Tblpayslitup = Tblpayslitup + "<tr>"
                                    Tblpayslitup = Tblpayslitup + "<td>" & IIf(dtSplitup.Rows(0)("BKC_DESC").ToString = "", dtSplitup.Rows(0)("BPC_PAYTYPES").ToString, dtSplitup.Rows(0)("BKC_DESC").ToString) & "</td>"
                                    Tblpayslitup = Tblpayslitup + "<td>" + FormatNumber(Val(dtSplitup.Rows(0)("Bank").ToString) + Val(dtSplitup.Rows(0)("credit").ToString) + Val(dtSplitup.Rows(0)("cheque").ToString), Convert.ToInt32(decimalCount), , , TriState.UseDefault) + "</td>"
                                    Tblpayslitup = Tblpayslitup + "</tr>"
                                    If PaySplit <> "" Then
                                        PaySplit = PaySplit + ","
                                    End If
                                    PaySplit = PaySplit & IIf(dtSplitup.Rows(0)("BKC_DESC").ToString = "", dtSplitup.Rows(0)("BPC_PAYTYPES").ToString, dtSplitup.Rows(0)("BKC_DESC").ToString)
                                End If
                            End If
                            ' Example: cash 100 and card 50 with OPC_HOSBKCCODE set give a Cash
                            ' row and a card row, and PaySplit becomes "Cash," followed by
                            ' BPC_PAYTYPES.
                            If dtSplitup.Rows(0)("OPC_HOSBKCCODE").ToString <> "" And Val(dtSplitup.Rows(0)("card").ToString) > 0 Then
                                Tblpayslitup = Tblpayslitup + "<tr>"
                                Tblpayslitup = Tblpayslitup + "<td>" + dtSplitup.Rows(0)("BPC_PAYTYPES").ToString + "</td>"
                                Tblpayslitup = Tblpayslitup + "<td>" + FormatNumber(Val(dtSplitup.Rows(0)("card").ToString), Convert.ToInt32(decimalCount), , , TriState.UseDefault) + "</td>"
                                Tblpayslitup = Tblpayslitup + "</tr>"
                                If PaySplit <> "" Then
                                    PaySplit = PaySplit + ","
                                End If
                                PaySplit = PaySplit + dtSplitup.Rows(0)("BPC_PAYTYPES").ToString
                            End If
                            Tblpayslitup = Tblpayslitup + "</table>"
                        End If
                        Htmlcontent = Htmlcontent.Replace("[PaySplitTable]", Tblpayslitup)
                        Htmlcontent = Htmlcontent.Replace("[PaySplit]", PaySplit)
                    Else
                        Htmlcontent = Htmlcontent.Replace("[PaySplitTable]", "")
                        Htmlcontent = Htmlcontent.Replace("[PaySplit]", "")
                    End If
                Else
                    Htmlcontent = Htmlcontent.Replace("[PaySplitTable]", "")
                    Htmlcontent = Htmlcontent.Replace("[PaySplit]", "")
                End If
                ' The fully substituted HTML is the generator's only input; every placeholder has
                ' to be replaced before this point.
                Dim mypdfGen As New PDFGenerator
                mypdfGen.SourceHtmlString = Htmlcontent

                Dim OutPutFileName As String
                ' The name is "RES_" plus day, month, two-digit year and 24-hour time to the
                ' second, so two prints within the same second share a name.
                OutPutFileName = "RES_" + DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") + ".pdf"
                Response.ContentType = "application/pdf"
                Response.AddHeader("content-disposition", "inline;filename=" + OutPutFileName)

                ' The generated bytes are written before ErrorString is checked, so a generator
                ' error is only logged, with both the message and the full HTML.
                Response.BinaryWrite(mypdfGen.GeneratePdfDocument(True))
                If mypdfGen.ErrorString <> "" Then
                    GenFun.AddToLogFile("PrintConsolidateBill ; Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & ", Exception Name: " & mypdfGen.ErrorString, Nothing, "", "")
                    GenFun.AddToLogFile("PrintConsolidateBill ; Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & ", Html Content: " & Htmlcontent, Nothing, "", "")

                End If
                mypdfGen.DebugMode = False
                ' Recording the print with the same "S" code that GetPrintCount reads makes the
                ' next print of this bill count this one. It runs only after the PDF is written
                ' without an exception.
                opBillBll.UpdateBillForPrint(opcslno, "S")
            Else
                DivNoContent.Visible = True
            End If

        Catch ex As Exception
            ' Any failure, from template reading to PDF output, ends here: it logs the method
            ' name, message and request URL, and skips the print update.
            GenFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

End Class
