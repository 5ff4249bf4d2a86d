' Builds a PDF of one consolidated outpatient refund and streams it to the browser, using an HTML
' template and a refund detail table. PrintConsolidatedRefund reads
' PrintConsolidatedRefundDetail.htm from the site's Html folder. It fills the template's bracketed
' placeholders from the first row of the refund data, then builds an item table whose columns come
' from the template's [itemList] print-table definition. The flag argument ("TC", "OC" or anything
' else) decides which credit, net and patient-pay figures appear, both in each row and in the
' summary block. The finished HTML goes to the PDF generator, and the bytes are written inline to
' the response; an exception is logged instead of being shown.
Imports Cylaza.Mediware.CAS.Domain
Imports System.IO

Partial Class OP_PrintConsolidateBill
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' rocslno and flag go unchanged to ConsolidatedRefundDetails. The same flag then controls the
    ''' column set, the per-row net amount and every summary figure, so the same value must be used
    ''' from start to finish. When the detail query returns no rows, no PDF is written and the
    ''' response is left untouched.
    ''' </summary>
    Private Sub PrintConsolidatedRefund(ByVal rocslno As String, Optional ByVal flag As String = "")
        Dim str As String = ""
        Dim gn As GenFunction
        Dim dtHIS As DataTable = New DataTable
        Dim sb As System.Text.StringBuilder
        ' Counts the header cells actually emitted, then becomes the colspan of each group heading
        ' row so the heading spans the full table. Example: all ten known fields visible and flag
        ' "TC" gives Credit counted and PatientPay skipped, so 9.
        Dim colSpancount As Integer
        ' grossAmt and Discount are running sums of every row's GROAMT and RFN_DISAMT. They feed
        ' [NetAmt] only for the "TC" and "OC" flags; the other summary amounts come from the
        ' header columns.
        Dim grossAmt As Double
        Dim Discount As Double
        Dim Copayment As Double
        Dim Deduction As Double

        Dim dtinsurance As DataTable = New DataTable
        ' Sum of RFN_NETAMT over the rows marked with an asterisk in the item table; it fills
        ' [NoninsuredAmt].
        Dim totinsuredAmt As Double

        Dim obj As OPBillBLL
        Dim objRefundBill As OPConsolidateRefundBLL

        objRefundBill = New OPConsolidateRefundBLL
        sb = New System.Text.StringBuilder
        Discount = 0
        Deduction = 0
        gn = New GenFunction
        Copayment = 0
        grossAmt = 0
        totinsuredAmt = 0

        obj = New OPBillBLL
        Dim reader As StreamReader
        Dim table As PrintTable
        Dim tables As PrintTableList
        Dim currencyName As String = ""
        Dim currencyNotation As String = ""
        sb.Append("")
        tables = New PrintTableList
        table = New PrintTable
        colSpancount = 0
        Dim info As IO.FileInfo
        Dim htmlPath As String
        Dim oPDFGenerator As Cylaza.Mediware.PdfGenerator.PDFGenerator
        Dim VatEnabled As String
        Dim dtCurrency As DataTable
        ' Holds the PC_CODE of the previous row; a different code on the current row starts a new
        ' group heading.
        Dim incId As String
        ' The Detail* values are parsed again for every row and hold only the current row's
        ' figures.
        Dim DetailIPAmt As Decimal
        Dim DetailGroAmt As Decimal
        Dim DetailRpnRtDeduct As Decimal
        Dim DetailRpnRtCoPayment As Decimal
        Dim DetailCRAmt As Decimal
        Dim DetailNtAmt As Decimal
        Dim DetailPayAmt As Decimal
        Dim Datalevel As String
        Dim AmtClaimed As Double
        Dim AmtText As String
        Dim patientPaywords As String
        ' TaxCR and TaxCH are reset at the top of each row and decide how that row's tax is split
        ' between the Credit and PatientPay cells.
        Dim TaxCR As Double
        Dim TaxCH As Double
        Dim DetailTax As Double
        Try
            spTitle.InnerText = ""
            ' The template path is the application root plus \Html\, so the .htm file has to be
            ' deployed with the site.
            htmlPath = Server.MapPath("~") + "\Html\"
            info = New IO.FileInfo(htmlPath & "PrintConsolidatedRefundDetail.htm")
            reader = info.OpenText()
            ' The template is HTML-decoded once before any Replace call, so every placeholder is
            ' matched against decoded text.
            str = Server.HtmlDecode(reader.ReadToEnd())
            reader.Close()

            gn.HospitalInformation(str, "")

            ' The VAT flag is looked up by the session's HoCode. A missing HoCode makes ToString
            ' throw, and control goes straight to the Catch.
            VatEnabled = obj.GetVatEnabledFlag((HttpContext.Current.Session.Item("HoCode")).ToString())

            ' Each row is one refunded item. Header values such as patient, refund number and the
            ' RON_* totals are always read from row 0.
            dtHIS = objRefundBill.ConsolidatedRefundDetails(rocslno, flag)
            ' The item table's columns, order and visibility come from the print table named
            ' [itemList] taken from this template text, not from the data.
            tables = gn.GetPrintTable(str)

            dtCurrency = obj.GetCurrencyAsDt
            ' Only the first currency row is used. With no rows, currencyName and currencyNotation
            ' stay empty; they are used only when amounts are turned into words.
            If (dtCurrency.Rows.Count > 0) Then
                currencyName = (dtCurrency.Rows(0).Item("CURRANCY")) & ""
                currencyNotation = (dtCurrency.Rows(0).Item("COINNOTATION")) & ""
            End If
            ' Every placeholder replacement and the PDF output sit inside this check, so an empty
            ' result set produces no document.
            If dtHIS.Rows.Count > 0 Then
                table = tables.GetPrintTable("[itemList]")
                str = str.Replace("[Mh_Code]", Session("HoCode").ToString)
                ' ROC_CANCEL equal to "C" prints "Cancelled"; any other value clears the
                ' placeholder.
                If (dtHIS.Rows(0).Item("ROC_CANCEL")).ToString = "C" Then
                    str = str.Replace("[Cancel]", "Cancelled")
                Else
                    str = str.Replace("[Cancel]", "")
                End If
                str = str.Replace("[PatientName]", dtHIS.Rows(0).Item("PTC_NAME").ToString())
                str = str.Replace("[Age/Sex]", dtHIS.Rows(0).Item("Age").ToString())

                ' The comma is inserted only when both address lines are non-empty. Example: "12
                ' Main St" and "North" give "12 Main St,North", while a blank second line gives
                ' just "12 Main St".
                If dtHIS.Rows(0).Item("ptc_loadd1").ToString() <> "" And dtHIS.Rows(0).Item("PTC_LOADD2").ToString() <> "" Then
                    str = str.Replace("[Address]", dtHIS.Rows(0).Item("PTC_LOADD1").ToString() + "," + dtHIS.Rows(0).Item("PTC_LOADD2").ToString())
                Else
                    str = str.Replace("[Address]", dtHIS.Rows(0).Item("PTC_LOADD1").ToString() + dtHIS.Rows(0).Item("PTC_LOADD2").ToString())
                End If
                ' Credit refunds add CUC_NAME to the title, for example "(Credit-<CUC_NAME>)"; any
                ' other payment type shows only the RPC_CACR text.
                If dtHIS.Rows(0).Item("RPC_CACR").ToString = "Credit" Then
                    str = str.Replace("[Title]", " OUTPATIENT REFUND INVOICE DETAILS (" + dtHIS.Rows(0).Item("RPC_CACR").ToString() + "-" + dtHIS.Rows(0).Item("CUC_NAME").ToString + ")")
                Else
                    str = str.Replace("[Title]", " OUTPATIENT REFUND INVOICE DETAILS (" + dtHIS.Rows(0).Item("RPC_CACR").ToString() + ")")
                End If

                ' The hidden field keeps the currency from the refund row, which can differ from
                ' the currency table read above.
                hdncurrency.Value = dtHIS.Rows(0).Item("CURRANCY").ToString()
                str = str.Replace("[Payment Type]", dtHIS.Rows(0).Item("RPC_CACR").ToString())
                str = str.Replace("[Refund No]", dtHIS.Rows(0).Item("RO_NO").ToString())

                str = str.Replace("[Doctor]", dtHIS.Rows(0).Item("DOC_NAME").ToString())
                ' CDate parses the stored text using the server culture, and the result is printed
                ' as day/month/year in invariant form. A blank or unparseable value throws, and
                ' the whole print falls into the Catch.
                str = str.Replace("[Refund Date]", CDate(dtHIS.Rows(0).Item("RFD_DATE").ToString).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                str = str.Replace("[DOB]", CDate(dtHIS.Rows(0).Item("PTD_DOB").ToString).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                str = str.Replace("[PatientNo]", dtHIS.Rows(0).Item("PT_NO").ToString())
                str = str.Replace("[Invoiceno]", dtHIS.Rows(0).Item("OP_NO").ToString())

                ' Insurance is looked up with the INS_SLNO and SC_CODE of the first row. An empty
                ' result or an empty column leaves both insurance placeholders blank.
                dtinsurance = objRefundBill.GetRefundInsurance(dtHIS.Rows(0).Item("INS_SLNO").ToString(), dtHIS.Rows(0).Item("SC_CODE").ToString)

                If dtinsurance.Rows.Count > 0 Then
                    If dtinsurance.Rows(0).Item("INC_DESC").ToString = "" Then
                        str = str.Replace("[Insurance]", String.Empty)
                    Else
                        str = str.Replace("[Insurance]", dtinsurance.Rows(0).Item("INC_DESC").ToString)
                    End If

                    If dtinsurance.Rows(0).Item("INS_POLICYNO").ToString = "" Then
                        str = str.Replace("[InsuranceNo]", String.Empty)
                    Else
                        str = str.Replace("[InsuranceNo]", dtinsurance.Rows(0).Item("INS_POLICYNO").ToString)
                    End If
                Else
                    str = str.Replace("[Insurance]", String.Empty)
                    str = str.Replace("[InsuranceNo]", String.Empty)
                End If
                ' The item table is built as a separate HTML string and replaces [item List] in
                ' the template near the end.
                sb.AppendLine("<table id='tblproList'  cellspacing='0' cellpadding='2' style='" + table.TableStyle + "'>")
                sb.AppendLine("<thead>")
                sb.AppendLine("      <tr style='" + table.HeaderRowStyle + "' >")

                ' Each visible field with a recognised Id adds one header cell and one to
                ' colSpancount. An unrecognised Id adds nothing, and the row loop below skips it
                ' in the same way, so the columns stay aligned.
                For Each field As PrintField In table.Fields
                    If (field.Visible) Then
                        Select Case (field.Id)
                            Case "Description"
                                colSpancount = colSpancount + 1
                                sb.AppendLine("        <th style='" + field.HeaderStyle + table.HeaderDefaultCellStyle + "'>" + field.Title + "</th>")
                            Case "Date"
                                colSpancount = colSpancount + 1
                                sb.AppendLine("        <th style='" + field.HeaderStyle + table.HeaderDefaultCellStyle + "'>" + field.Title + "</th>")
                            Case "Price"
                                colSpancount = colSpancount + 1
                                sb.AppendLine("        <th style='" + field.HeaderStyle + table.HeaderDefaultCellStyle + "'>" + field.Title + "</th>")
                            Case "Unit"
                                colSpancount = colSpancount + 1
                                sb.AppendLine("        <th style='" + field.HeaderStyle + table.HeaderDefaultCellStyle + "'>" + field.Title + "</th>")
                            Case "Gross"
                                colSpancount = colSpancount + 1
                                sb.AppendLine("        <th style='" + field.HeaderStyle + table.HeaderDefaultCellStyle + "'>" + field.Title + "</th>")
                            Case "Discount"
                                colSpancount = colSpancount + 1
                                sb.AppendLine("        <th style='" + field.HeaderStyle + table.HeaderDefaultCellStyle + "'>" + field.Title + "</th>")
                            Case "NetAmount"
                                colSpancount = colSpancount + 1
                                sb.AppendLine("        <th style='" + field.HeaderStyle + table.HeaderDefaultCellStyle + "'>" + field.Title + "</th>")
                            ' The Credit column is labelled "Credit" for "TC" and "Co-pay/Deduct"
                            ' for "OC". For other flags it appears only on Credit refunds;
                            ' otherwise no header is emitted, and the rows emit no cell either.
                            Case "Credit"
                                If flag = "TC" Then
                                    colSpancount = colSpancount + 1
                                    sb.AppendLine("        <th style='" + field.HeaderStyle + table.HeaderDefaultCellStyle + "'>Credit</th>")
                                ElseIf flag = "OC" Then
                                    colSpancount = colSpancount + 1
                                    sb.AppendLine("        <th style='" + field.HeaderStyle + table.HeaderDefaultCellStyle + "'>Co-pay/Deduct</th>")
                                ElseIf dtHIS.Rows(0).Item("Rpc_Cacr").ToString = "Credit" Then

                                    colSpancount = colSpancount + 1
                                    sb.AppendLine("        <th style='" + field.HeaderStyle + table.HeaderDefaultCellStyle + "'>Credit</th>")
                                End If

                            Case "Tax"
                                colSpancount = colSpancount + 1
                                sb.AppendLine("        <th style='" + field.HeaderStyle + table.HeaderDefaultCellStyle + "'>" + field.Title + "</th>")
                            ' PatientPay is dropped for "TC" and "OC". Continue For moves to the
                            ' next field without counting a column.
                            Case "PatientPay"
                                If flag = "TC" Then
                                    Continue For
                                ElseIf flag = "OC" Then
                                    Continue For
                                Else
                                    colSpancount = colSpancount + 1
                                    sb.AppendLine("        <th style='" + field.HeaderStyle + table.HeaderDefaultCellStyle + "'>" + field.Title + "</th>")

                                End If

                        End Select

                    End If
                Next
                sb.AppendLine("</tr>")
                sb.AppendLine("</thead>")
                sb.AppendLine("<tbody >")

                incId = ""
                ' A DBNull payable becomes 0 and later prints as NIL in words. This value is read
                ' once from the first row and is not changed by the row loop.
                Dim PatientPayable As Double = Convert.ToDouble(IIf(IsDBNull(dtHIS.Rows(0).Item("RON_PTPAYABLE")), 0, dtHIS.Rows(0).Item("RON_PTPAYABLE")))

                ' Each row emits one item line. A group heading line is added first whenever its
                ' PC_CODE differs from the previous row's.
                For rowSlno As Integer = 0 To dtHIS.Rows.Count - 1
                    TaxCH = 0
                    TaxCR = 0
                    DetailTax = 0
                    ' Based on the first row: a Credit refund with no insurance serial and no
                    ' scheme code moves all of the row's tax into the Credit cell. Example:
                    ' RFN_TOTTAXCH 2 and RFN_TOTTAXCR 3 give TaxCR 5 and TaxCH 0. Otherwise TaxCR
                    ' 3 goes to Credit and TaxCH 2 to PatientPay.
                    If dtHIS.Rows(0).Item("INS_SLNO").ToString = "" And dtHIS.Rows(0).Item("SC_CODE").ToString = "" And dtHIS.Rows(0).Item("RPC_CACR").ToString = "Credit" Then
                        TaxCR = dtHIS.Rows(rowSlno).Item("RFN_TOTTAXCH") + dtHIS.Rows(rowSlno).Item("RFN_TOTTAXCR")
                        TaxCH = 0
                    Else
                        TaxCR = dtHIS.Rows(rowSlno).Item("RFN_TOTTAXCR")
                        TaxCH = dtHIS.Rows(rowSlno).Item("RFN_TOTTAXCH")
                    End If
                    Datalevel = dtHIS.Rows(rowSlno).Item("PC_CODE")
                    DetailTax = dtHIS.Rows(rowSlno).Item("RFN_TOTTAX")
                    ' Grouping compares only adjacent rows. Rows that share a PC_CODE get a single
                    ' heading only if the query returns them next to each other; scattered rows
                    ' repeat the heading.
                    If incId <> Datalevel Then
                        sb.AppendLine("<tr>")

                        If VatEnabled <> "N" Then
                            ' Only < and > are escaped in the group description before it is
                            ' placed into the HTML.
                            sb.AppendLine("<td  colspan='" & colSpancount & "' style='font-weight:bold;text-align:left;padding-top: .5em; padding-bottom: .5em;padding-left:1.5em''>" + (dtHIS.Rows(rowSlno).Item("PCC_DESC")).ToString().Replace("<", "&lt;").Replace(">", "&gt;") + "</td>")
                        Else
                            sb.AppendLine("<td  colspan='" & colSpancount & "' style='font-weight:bold;text-align:left;padding-top: .5em; padding-bottom: .5em;padding-left:1.5em''>" + (dtHIS.Rows(rowSlno).Item("PCC_DESC")).ToString().Replace("<", "&lt;").Replace(">", "&gt;") + "</td>")
                        End If

                        sb.AppendLine("</tr>")

                        ' The values are parsed from their text form. A DBNull becomes an empty
                        ' string, which Convert.ToDecimal rejects, so a null amount in any row
                        ' sends the whole print into the Catch.
                        DetailIPAmt = Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("RFN_DISAMT").ToString)
                        DetailGroAmt = Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("GROAMT").ToString)
                        DetailRpnRtDeduct = Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("RPN_RTDEDUCT").ToString)
                        DetailRpnRtCoPayment = Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("RPN_RTCOPAYMENT").ToString)
                        DetailCRAmt = Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("Cramt").ToString)
                        DetailPayAmt = Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("Paypay").ToString)

                        ' Net per row depends on the flag. Example: gross 100, discount 10, Cramt
                        ' 60, deduct 5, co-pay 15 gives 30 for "TC", 70 for "OC" and 90 otherwise.
                        If flag = "TC" Then
                            DetailNtAmt = DetailGroAmt - (DetailIPAmt + DetailCRAmt)
                        ElseIf flag = "OC" Then
                            DetailNtAmt = DetailGroAmt - (DetailIPAmt + DetailRpnRtDeduct + DetailRpnRtCoPayment)
                        Else
                            DetailNtAmt = DetailGroAmt - DetailIPAmt
                        End If

                        ' These totals are accumulated the same way in both branches, whether or
                        ' not a heading was written.
                        Discount = Discount + Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("RFN_DISAMT").ToString)
                        grossAmt = grossAmt + Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("GROAMT").ToString)
                        Deduction = Deduction + Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("RPN_RTDEDUCT").ToString)
                        Copayment = Copayment + Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("RPN_RTCOPAYMENT").ToString)
                        ' A row counts toward [NoninsuredAmt] and gets an asterisk only when the
                        ' refund carries an insurance serial or scheme code and the row's
                        ' RPC_SCHEME is not "Y".
                        If (dtHIS.Rows(0).Item("INS_SLNO").ToString() <> "" Or dtHIS.Rows(0).Item("SC_CODE").ToString() <> "") AndAlso dtHIS.Rows(rowSlno).Item("RPC_SCHEME").ToString() <> "Y" Then
                            totinsuredAmt = totinsuredAmt + Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("RFN_NETAMT").ToString)
                        End If


                        ' The cells follow the same field order and the same skip rules as the
                        ' header, so each cell lands under its own column.
                        sb.AppendLine("<tr style='" + table.ItemRowStyle + "' >")
                        For Each field As PrintField In table.Fields
                            If Not field.Visible Then
                                Continue For
                            End If
                            Select Case (field.Id)
                                Case "Description"
                                    ' The description is escaped for < and >. The optional
                                    ' asterisk is appended inside the same cell before it closes.
                                    sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + (dtHIS.Rows(rowSlno).Item("PDC_DESC")).ToString().Replace("<", "&lt;").Replace(">", "&gt;") + "")

                                    If (dtHIS.Rows(0).Item("INS_SLNO").ToString() <> "" Or dtHIS.Rows(0).Item("SC_CODE").ToString() <> "") AndAlso dtHIS.Rows(rowSlno).Item("RPC_SCHEME").ToString() <> "Y" Then
                                        sb.AppendLine("<span style='font-weight:bold'>*</span>")
                                    End If
                                    sb.AppendLine("</td>")
                                Case "Date"
                                    sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + CDate(dtHIS.Rows(rowSlno).Item("RFD_DATE").ToString).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "</td>")
                                ' FormatNumber rounds to decimalCount places with digit grouping
                                ' off. Example: 1234.5 with two places prints "1234.50".
                                Case "Price"
                                    sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + FormatNumber(dtHIS.Rows(rowSlno).Item("RPN_RATE").ToString, Convert.ToInt32(decimalCount), , , TriState.False) + "</td>")

                                Case "Unit"
                                    ' The quantity is concatenated as stored, with no number
                                    ' formatting.
                                    sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" & dtHIS.Rows(rowSlno).Item("RFN_QTY") & "</td>")
                                Case "Gross"
                                    sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + FormatNumber(dtHIS.Rows(rowSlno).Item("GROAMT"), Convert.ToInt32(decimalCount), , , TriState.False) + "</td>")
                                Case "Discount"
                                    sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + FormatNumber(dtHIS.Rows(rowSlno).Item("RFN_DISAMT"), Convert.ToInt32(decimalCount), , , TriState.False) + "</td>")
                                Case "NetAmount"
                                    sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + FormatNumber(DetailNtAmt, Convert.ToInt32(decimalCount), , , TriState.False) + "</td>")
                                ' The cell follows the header rule exactly. Example for a Credit
                                ' refund with no flag: Cramt 40 and TaxCR 5 print 45.00 at two
                                ' places. When neither flag nor Credit applies, no cell is
                                ' written.
                                Case "Credit"
                                    If flag = "TC" Then
                                        sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + FormatNumber(DetailCRAmt, Convert.ToInt32(decimalCount), , , TriState.False) + "</td>")
                                    ElseIf flag = "OC" Then
                                        sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + FormatNumber(DetailRpnRtCoPayment + DetailRpnRtDeduct, Convert.ToInt32(decimalCount), , , TriState.False) + "</td>")
                                    ElseIf dtHIS.Rows(0).Item("Rpc_Cacr").ToString = "Credit" Then

                                        sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + FormatNumber(CDbl(DetailCRAmt) + TaxCR, Convert.ToInt32(decimalCount), , , TriState.False) + "</td>")
                                    End If
                                Case "Tax"
                                    sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + FormatNumber(DetailTax, Convert.ToInt32(decimalCount), , , TriState.False) + "</td>")
                                Case "PatientPay"
                                    If flag = "TC" Then
                                        Continue For
                                    ElseIf flag = "OC" Then
                                        Continue For
                                    Else
                                        ' Patient pay is Paypay plus TaxCH. Example: 20 and 2
                                        ' print 22.00. Under the uninsured-credit split, TaxCH is
                                        ' 0, so only Paypay shows.
                                        sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + FormatNumber(CDbl(DetailPayAmt) + TaxCH, Convert.ToInt32(decimalCount), , , TriState.False) + "</td>")

                                    End If

                            End Select
                        Next

                        sb.AppendLine("</tr>")
                        ' incId must be updated after the row so that the next row with the same
                        ' PC_CODE takes the else branch and gets no heading.
                        incId = dtHIS.Rows(rowSlno).Item("PC_CODE").ToString()

                    Else
                        ' This branch repeats the calculations and cells of the heading branch,
                        ' without the heading. Any change to a formula or cell must be made in
                        ' both branches, or totals and columns will differ between the first row
                        ' of a group and the rest.
                        DetailIPAmt = Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("RFN_DISAMT").ToString)
                        DetailGroAmt = Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("GROAMT").ToString)
                        DetailRpnRtDeduct = Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("RPN_RTDEDUCT").ToString)
                        DetailRpnRtCoPayment = Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("RPN_RTCOPAYMENT").ToString)
                        DetailCRAmt = Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("Cramt").ToString)
                        DetailPayAmt = Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("Paypay").ToString)

                        If flag = "TC" Then
                            DetailNtAmt = DetailGroAmt - (DetailIPAmt + DetailCRAmt)
                        ElseIf flag = "OC" Then
                            DetailNtAmt = DetailGroAmt - (DetailIPAmt + DetailRpnRtDeduct + DetailRpnRtCoPayment)
                        Else
                            DetailNtAmt = DetailGroAmt - DetailIPAmt
                        End If
                        Discount = Discount + Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("RFN_DISAMT").ToString)
                        grossAmt = grossAmt + Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("GROAMT").ToString)

                        Deduction = Deduction + Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("RPN_RTDEDUCT").ToString)
                        Copayment = Copayment + Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("RPN_RTCOPAYMENT").ToString)

                        If (dtHIS.Rows(0).Item("INS_SLNO").ToString() <> "" Or dtHIS.Rows(0).Item("SC_CODE").ToString() <> "") AndAlso dtHIS.Rows(rowSlno).Item("RPC_SCHEME").ToString() <> "Y" Then
                            totinsuredAmt = totinsuredAmt + Convert.ToDecimal(dtHIS.Rows(rowSlno).Item("RFN_NETAMT").ToString)
                        End If

                        sb.AppendLine("<tr style='" + table.ItemRowStyle + "' >")
                        For Each field As PrintField In table.Fields
                            If field.Visible Then
                                Select Case (field.Id)
                                    Case "Description"
                                        sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + (dtHIS.Rows(rowSlno).Item("PDC_DESC")).ToString().Replace("<", "&lt;").Replace(">", "&gt;") + "")

                                        If (dtHIS.Rows(0).Item("INS_SLNO").ToString() <> "" Or dtHIS.Rows(0).Item("SC_CODE").ToString() <> "") AndAlso dtHIS.Rows(rowSlno).Item("RPC_SCHEME").ToString() <> "Y" Then
                                            sb.AppendLine("<span style='font-weight:bold'>*</span>")
                                        End If
                                        sb.AppendLine("</td>")
                                    Case "Date"
                                        sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + CDate(dtHIS.Rows(rowSlno).Item("RFD_DATE").ToString).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "</td>")
                                    Case "Price"
                                        sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + FormatNumber(dtHIS.Rows(rowSlno).Item("RPN_RATE").ToString, Convert.ToInt32(decimalCount), , , TriState.False) + "</td>")

                                    Case "Unit"
                                        sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" & dtHIS.Rows(rowSlno).Item("RFN_QTY") & "</td>")
                                    Case "Gross"
                                        sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + FormatNumber(dtHIS.Rows(rowSlno).Item("GROAMT"), Convert.ToInt32(decimalCount), , , TriState.False) + "</td>")
                                    Case "Discount"
                                        sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + FormatNumber(dtHIS.Rows(rowSlno).Item("RFN_DISAMT"), Convert.ToInt32(decimalCount), , , TriState.False) + "</td>")
                                    Case "NetAmount"
                                        sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + FormatNumber(DetailNtAmt, Convert.ToInt32(decimalCount), , , TriState.False) + "</td>")
                                    Case "Credit"
                                        If flag = "TC" Then
                                            sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + FormatNumber(DetailCRAmt, Convert.ToInt32(decimalCount), , , TriState.False) + "</td>")
                                        ElseIf flag = "OC" Then
                                            sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + FormatNumber(DetailRpnRtCoPayment + DetailRpnRtDeduct, Convert.ToInt32(decimalCount), , , TriState.False) + "</td>")
                                        ElseIf dtHIS.Rows(0).Item("Rpc_Cacr").ToString = "Credit" Then

                                            sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + FormatNumber(CDbl(DetailCRAmt) + TaxCR, Convert.ToInt32(decimalCount), , , TriState.False) + "</td>")
                                        End If
                                    Case "Tax"
                                        sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + FormatNumber(DetailTax, Convert.ToInt32(decimalCount), , , TriState.False) + "</td>")
                                    Case "PatientPay"
                                        If flag = "TC" Then
                                            Continue For
                                        ElseIf flag = "OC" Then
                                            Continue For
                                        Else
                                            sb.AppendLine("<td style='" + field.ItemStyle + table.ItemDefaultCellStyle + "'>" + FormatNumber(CDbl(DetailPayAmt) + TaxCH, Convert.ToInt32(decimalCount), , , TriState.False) + "</td>")

                                        End If
                                End Select
                            End If

                        Next
                        sb.AppendLine("</tr>")

                        incId = dtHIS.Rows(rowSlno).Item("PC_CODE").ToString()
                    End If
                Next
                ' The closing tags end the item table. The full string is substituted into the
                ' template after the summary figures are filled.
                sb.AppendLine("</tbody></table>")
                ' The summary gross and discount come from the header columns RON_GROSS and
                ' RON_DISCOUNT, not from the row sums; a blank value prints as zero.
                If dtHIS.Rows(0).Item("RON_GROSS").ToString() <> "" Then
                    str = str.Replace("[GrossAmt]", FormatNumber(IIf(Convert.ToDouble(dtHIS.Rows(0).Item("RON_GROSS")) <> 0, dtHIS.Rows(0).Item("RON_GROSS"), 0), Convert.ToInt32(decimalCount), , , TriState.False))
                Else
                    str = str.Replace("[GrossAmt]", FormatNumber(Convert.ToDouble(0), Convert.ToInt32(decimalCount), , , TriState.False))
                End If
                If dtHIS.Rows(0).Item("RON_DISCOUNT").ToString() <> "" Then
                    str = str.Replace("[Discount]", FormatNumber(IIf(Convert.ToDouble(dtHIS.Rows(0).Item("RON_DISCOUNT")) <> 0, dtHIS.Rows(0).Item("RON_DISCOUNT"), 0), Convert.ToInt32(decimalCount), , , TriState.False))
                Else
                    str = str.Replace("[Discount]", FormatNumber(Convert.ToDouble(0), Convert.ToInt32(decimalCount), , , TriState.False))

                End If

                ' For "TC", a "Y" in ROC_COPAYDED_SPLIT fills [AmtClaimed] from
                ' RON_COPAYDED_CREDIT, shows RON_CREDIT as billed to other insurance and zeroes
                ' the deduct and co-payment lines.
                If flag = "TC" Then
                    If dtHIS.Rows(0).Item("ROC_COPAYDED_SPLIT") = "Y" Then
                        If dtHIS.Rows(0).Item("RON_COPAYDED_CREDIT").ToString() <> "" Then
                            str = str.Replace("[AmtClaimed]", FormatNumber(Convert.ToDouble(dtHIS.Rows(0).Item("RON_COPAYDED_CREDIT").ToString), Convert.ToInt32(decimalCount), , , TriState.False))
                        Else
                            str = str.Replace("[AmtClaimed]", FormatNumber(Convert.ToDouble(0), Convert.ToInt32(decimalCount), , , TriState.False))
                        End If
                        str = str.Replace("[Billother]", "Billed To Other Insurance")
                        If dtHIS.Rows(0).Item("RON_CREDIT").ToString() <> "" Then
                            str = str.Replace("[BillOtherAmt]", FormatNumber(Convert.ToDouble(dtHIS.Rows(0).Item("RON_CREDIT").ToString), Convert.ToInt32(decimalCount), , , TriState.False))
                        Else
                            str = str.Replace("[BillOtherAmt]", FormatNumber(Convert.ToDouble(0), Convert.ToInt32(decimalCount), , , TriState.False))
                        End If
                        str = str.Replace("[DeductAmt]", "0.00")
                        str = str.Replace("[CopaymentAmt]", "0.00")
                        str = str.Replace("[Deduct Amount]", "")
                        str = str.Replace("[Co-Payment Amount]", "")

                    Else
                        str = str.Replace("[Billother]", "")
                        str = str.Replace("[BillOtherAmt]", "0.00")
                        str = str.Replace("[DeductAmt]", FormatNumber(Convert.ToDouble(dtHIS.Rows(0).Item("RON_TOTDEDUCT").ToString), Convert.ToInt32(decimalCount), , , TriState.False))
                        str = str.Replace("[CopaymentAmt]", FormatNumber(Convert.ToDouble(dtHIS.Rows(0).Item("RON_TOTCOPAYMENT").ToString), Convert.ToInt32(decimalCount), , , TriState.False))
                        str = str.Replace("[Deduct Amount]", "Deduct Amount")
                        str = str.Replace("[Co-Payment Amount]", "Co-Payment Amount")

                    End If
                    ' Example: summed gross 100, summed discount 10, RON_CREDIT 60 and SALETAXCR 4
                    ' give a net of 34.
                    str = str.Replace("[NetAmt]", FormatNumber(((grossAmt - Discount) - dtHIS.Rows(0).Item("RON_CREDIT")) + dtHIS.Rows(0).Item("SALETAXCR"), Convert.ToInt32(decimalCount), , , TriState.False))
                    str = str.Replace("[Taxtotal]", FormatNumber(dtHIS.Rows(0).Item("RON_SALETAXCOPAYDED"), Convert.ToInt32(decimalCount), , , TriState.False))
                ElseIf flag = "OC" Then
                    If dtHIS.Rows(0).Item("RON_CREDIT").ToString() <> "" Then
                        str = str.Replace("[AmtClaimed]", FormatNumber(Convert.ToDouble(dtHIS.Rows(0).Item("RON_CREDIT").ToString), Convert.ToInt32(decimalCount), , , TriState.False))
                    Else
                        str = str.Replace("[AmtClaimed]", FormatNumber(Convert.ToDouble(0), Convert.ToInt32(decimalCount), , , TriState.False))
                    End If
                    str = str.Replace("[Billother]", "Billed To Other Insurance")
                    If dtHIS.Rows(0).Item("RON_COPAYDED_CREDIT").ToString() <> "" Then
                        str = str.Replace("[BillOtherAmt]", FormatNumber(Convert.ToDouble(dtHIS.Rows(0).Item("RON_COPAYDED_CREDIT").ToString), Convert.ToInt32(decimalCount), , , TriState.False))
                    Else
                        str = str.Replace("[BillOtherAmt]", FormatNumber(Convert.ToDouble(0), Convert.ToInt32(decimalCount), , , TriState.False))
                    End If
                    str = str.Replace("[DeductAmt]", "0.00")
                    str = str.Replace("[CopaymentAmt]", "0.00")
                    str = str.Replace("[Deduct Amount]", "")
                    str = str.Replace("[Co-Payment Amount]", "")

                    ' Example: summed gross 100, summed discount 10, RON_COPAYDED_CREDIT 20 and
                    ' SALETAXCH 3 give a net of 73.
                    str = str.Replace("[NetAmt]", FormatNumber(Convert.ToDouble(((grossAmt - Discount) - dtHIS.Rows(0).Item("RON_COPAYDED_CREDIT")) + dtHIS.Rows(0).Item("SALETAXCH")), Convert.ToInt32(decimalCount), , , TriState.False))
                    str = str.Replace("[Taxtotal]", FormatNumber(dtHIS.Rows(0).Item("SALETAXCR"), Convert.ToInt32(decimalCount), , , TriState.False))
                Else
                    ' For any other flag, the deduct, co-payment, net and tax figures come
                    ' directly from the header totals, and the billed-to-other line is cleared.
                    str = str.Replace("[Billother]", "")
                    str = str.Replace("[BillOtherAmt]", "0.00")
                    str = str.Replace("[DeductAmt]", FormatNumber(Convert.ToDouble(dtHIS.Rows(0).Item("RON_TOTDEDUCT").ToString), Convert.ToInt32(decimalCount), , , TriState.False))
                    str = str.Replace("[CopaymentAmt]", FormatNumber(Convert.ToDouble(dtHIS.Rows(0).Item("RON_TOTCOPAYMENT").ToString), Convert.ToInt32(decimalCount), , , TriState.False))
                    str = str.Replace("[Deduct Amount]", "Deduct Amount")
                    str = str.Replace("[Co-Payment Amount]", "Co-Payment Amount")
                    str = str.Replace("[NetAmt]", FormatNumber(Convert.ToDouble(dtHIS.Rows(0).Item("RON_NETAMT").ToString), Convert.ToInt32(decimalCount), , , TriState.False))
                    str = str.Replace("[Taxtotal]", FormatNumber(Convert.ToDouble(dtHIS.Rows(0).Item("RON_TOTTAX").ToString), Convert.ToInt32(decimalCount), , , TriState.False))
                End If

                ' This prints the sum of the asterisk-marked rows, accumulated in the row loop.
                str = str.Replace("[NoninsuredAmt]", FormatNumber(totinsuredAmt, Convert.ToInt32(decimalCount), , , TriState.False))

                ' A blank RON_PTPAYABLE prints as zero. A non-blank value is converted to Double,
                ' so text that is not a number throws into the Catch.
                If dtHIS.Rows(0).Item("RON_PTPAYABLE").ToString() <> "" Then
                    str = str.Replace("[PatientPayable]", FormatNumber(IIf(Convert.ToDouble(dtHIS.Rows(0).Item("RON_PTPAYABLE")) <> 0, dtHIS.Rows(0).Item("RON_PTPAYABLE"), 0), Convert.ToInt32(decimalCount), , , TriState.False))
                Else
                    str = str.Replace("[PatientPayable]", FormatNumber(Convert.ToDouble(0), Convert.ToInt32(decimalCount), , , TriState.False))
                End If
                ' The amount claimed is read as an absolute value, so a negative stored credit
                ' prints and is spelled out as positive.
                If flag = "TC" Then
                    AmtClaimed = Math.Abs(Convert.ToDouble(IIf(IsDBNull(dtHIS.Rows(0).Item("RON_COPAYDED_CREDIT")), 0, dtHIS.Rows(0).Item("RON_COPAYDED_CREDIT"))))
                Else
                    AmtClaimed = Math.Abs(Convert.ToDouble(IIf(IsDBNull(dtHIS.Rows(0).Item("RON_CREDIT")), 0, dtHIS.Rows(0).Item("RON_CREDIT"))))
                End If

                ' Replace only has an effect if [AmtClaimed] is still in the text. That is true
                ' for flags other than "TC" and "OC", and for "TC" without the split; the earlier
                ' branches have already consumed it in the other cases.
                If AmtClaimed > 0 Then
                    str = str.Replace("[AmtClaimed]", FormatNumber(AmtClaimed, Convert.ToInt32(decimalCount), , , TriState.False))
                Else
                    str = str.Replace("[AmtClaimed]", FormatNumber(0, Convert.ToInt32(decimalCount), , , TriState.False))
                End If

                AmtText = ""
                ' A zero amount prints NIL. Any other value goes to NumberToWords with the
                ' currency name and notation read above.
                If AmtClaimed = 0 Then
                    AmtText = "NIL"
                Else
                    AmtText = gn.NumberToWords(AmtClaimed, Convert.ToInt32(decimalCount), currencyName, currencyNotation, "")

                End If

                patientPaywords = ""
                ' A zero or blank payable prints NIL instead of words.
                If PatientPayable = 0 Then
                    patientPaywords = "NIL"
                Else
                    patientPaywords = gn.NumberToWords(PatientPayable, Convert.ToInt32(decimalCount), currencyName, currencyNotation, "")

                End If
                str = str.Replace("[ClaimedAmtWords]", AmtText)
                str = str.Replace("[PatientPaywords]", patientPaywords)
                ' The built item table replaces the [item List] placeholder in the template.
                str = str.Replace("[item List]", sb.ToString)
                ' Date.Today is turned into text with the server's current culture, unlike the
                ' other dates, which use a fixed day/month/year pattern.
                str = str.Replace("[PrintDate]", (Date.Today))
                ' Remarks are escaped only for < and >, the same as the descriptions.
                str = str.Replace("[Remarks]", (dtHIS.Rows(0).Item("OPC_REMARKS")).ToString().Replace("<", "&lt;").Replace(">", "&gt;"))
                str = str.Replace("[Username]", (Session.Item("UserName")).ToString())
                str = str.Replace("[Counter]", (Session.Item("CounterName")).ToString())
                str = str.Replace("[InvioceDatetime]", CDate(dtHIS.Rows(0).Item("RFD_DATE").ToString).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))

                ' The generator receives the fully substituted HTML; no placeholder replacement
                ' happens after this point.
                oPDFGenerator = New Cylaza.Mediware.PdfGenerator.PDFGenerator
                oPDFGenerator.SourceHtmlString = str
                ' The file name has a two-digit year and a resolution of one second, for example
                ' RES_05_03_24_14_07_09.pdf.
                Dim fileName As String = "RES_" & System.DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") + ".pdf"
                Response.ContentType = "application/pdf"
                ' "inline" asks the browser to display the PDF instead of saving it, under the
                ' generated name.
                Response.AddHeader("content-disposition", "inline;filename=" & fileName)
                Response.BinaryWrite(oPDFGenerator.GeneratePdfDocument(True))
                ' The bytes have already been written when ErrorString is checked. On an error,
                ' both the message and the full HTML are logged for diagnosis.
                If oPDFGenerator.ErrorString <> "" Then
                    gn.AddToLogFile("PrintConsolidateBill ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & oPDFGenerator.ErrorString, Nothing, "", "")
                    gn.AddToLogFile("PrintConsolidateBill ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Html Content: " & str, Nothing, "", "")
                End If

                oPDFGenerator.DebugMode = False
            End If
        Catch ex As Exception
            ' Any failure in reading the template, querying data or parsing values ends here. Only
            ' the message and request URL are logged, and nothing is shown to the user.
            gn.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try
    End Sub
End Class
