#Region "NameSpace"
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.IO
Imports System.Web.UI.WebControls
Imports System.Text
Imports System.Web.UI
Imports Cylaza.Mediware.CAS.Domain
Imports System.Data.SqlClient
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports System.Data.Odbc
Imports System.Drawing
Imports System.Web.Mail
Imports clsDAL
Imports System.Security.Cryptography
Imports Cylaza.Mediware.PdfGenerator
Imports System.Math
#End Region

Partial Class OP_PrintConsolidateBill
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Builds the approximate invoice detail PDF for a visit and streams it to the browser. It
    ''' reads the Html\OPApproximateInvoiceDetails.html template and fills the hospital and visit
    ''' header tokens. It then lays out the service lines of the doctors in DoCode as a table shaped
    ''' by the template's [InvoiceDetails] layout, fills the totals and the amount in words, writes
    ''' the PDF to the response and records a print of type "D". flag "OC" moves deduct and co-pay
    ''' into their own column and the net figure, and flag "TC" drops the lines whose RPC_SCHEME is
    ''' "N". Any exception is logged, with its full text, instead of reaching the caller.
    ''' </summary>
    Private Sub PrintApproximateConsolidateBillDetail(ByVal vscslno As String, Optional ByVal flag As String = "", Optional ByVal ptno As String = "", Optional ByVal DoCode As String = "")
        Dim dtHeader As New DataTable
        Dim dtDefaultCurrency As DataTable
        Dim PrintHTML As String = ""
        Dim GenFxn As GenFunction
        Dim RegBLL As RegistrationBLL
        Dim sbrowDetails, sbPckItms As StringBuilder
        ' Both flags stay False for the whole call. Each test that reads them therefore takes its
        ' False path.
        Dim blnOtherCashEnabled, blnNonInsuredService As Boolean
        Dim intCatCnt As Integer
        GenFxn = New GenFunction
        Dim OPBILL As New OPBillBLL
        sbrowDetails = New StringBuilder
        sbPckItms = New StringBuilder
        RegBLL = New RegistrationBLL
        sbrowDetails.Append("")
        Dim sr As StreamReader
        Dim pl_PrintTable As PrintTable
        Dim pl_PrintTableList As PrintTableList
        blnOtherCashEnabled = False
        blnNonInsuredService = False
        Dim CoinNotation As String
        Dim Currancy As String = ""
        CoinNotation = ""
        pl_PrintTableList = New PrintTableList
        pl_PrintTable = New PrintTable
        intCatCnt = 0
        Dim Vat_Enabled_Flag As String
        Dim dtAuthRight As DataTable
        Dim confgFileInfo As FileInfo
        Dim pathConfig As String
        Dim blnVatYN As Boolean
        Dim Pdfgen As PDFGenerator
        Dim tempRp_no As String
        Dim Pno As Integer
        ' Package, category and per-line working values. tempCessch and tempCesscr carry the
        ' charged and credited cess parts of the current line.
        Dim tempCoPayment, tempCrAmt, tempCess, tempCessch, tempCesscr, tempDeduct, tempDisc, tempDisPerc, newtotalCessch As Double
        Dim fileName As String
        Dim blnPrintCondi As Boolean
        Dim tempGrossAmt, GrossPTP, nmTotFeeLess As Double
        Dim dtONE As DataTable
        ' Running totals of the package being built. The three flush blocks print them in the
        ' package's summary row and then set them back to 0. As VB locals they start at 0 on every
        ' call.
        Dim UnitCess, UnitCopay, UnitCredit, UnitPriceDeduct, UnitDiscount, Gross, Ngamt, UnitCopayDeduct, totPatPay, UnitTax As Double
        ' blankTemp and prevPCCode hold the category code and Rp_No of the previous processed row.
        ' The loop compares the current row against them to find where a category or package ends.
        Dim tempPCC_Desc, tempPCC_Code, prevPCCode, blankTemp As String
        ' refundTotalCh and refundTotalCr collect the refunded charged and credited tax of the
        ' visit. nmTotRefund collects the refunded amounts of the printed lines.
        Dim temp_copayamt, tempPatPay, nmTotRefund, refundTotalCh, refundTotalCr As Double
        Dim dtRefundBillDetails As DataTable
        Dim strScheme As String
        Dim TempPatPayAmt As Double
        Dim NewTotalDeduct, NewTotalCoPayment As Double
        Dim blnCreditColumn As Boolean
        ' The New*, total* and nmTot* values are grand totals over every processed line. They are
        ' never reset inside the loop and feed only the token replacements after the table.
        Dim TotalTaxAmt, UnitPricech, UnitPricecr, TaxPer, nmTotDiscount, totalGross, NewTotalGrossPTP, NewTotalTaxAmt As Double
        Dim PrintableRow As PrintField
        Dim i As Integer
        Dim RowItem As PrintField
        Dim refundRowCount As Integer
        Dim Cat, item As String
        Try
            spTitle.InnerText = ""
            ' The template is found in the Html folder under the application root.
            pathConfig = Server.MapPath("~") & "\Html\"
            confgFileInfo = New FileInfo(pathConfig & "OPApproximateInvoiceDetails.html")
            ' OpenText reads the file as UTF-8. If the file is missing, the exception goes to the
            ' Catch block and nothing is written to the response.
            sr = confgFileInfo.OpenText()
            ' The template is HTML-decoded before its [..] tokens are replaced and before
            ' GetPrintTable reads its table definitions.
            PrintHTML = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()
            ' With an empty code, HospitalInformation uses the first hospital that Retrieve
            ' returns, which is the one with the lowest mh_code, not the hospital in
            ' Session("HoCode").
            GenFxn.HospitalInformation(PrintHTML, "")
            dtAuthRight = RegBLL.Getauthright
            ' Session("HoCode") must be set; if it is missing, ToString throws and the Catch block
            ' logs the error.
            dtHeader = OPBILL.FillVisitdetails(ptno, HttpContext.Current.Session("HoCode").ToString(), vscslno)
            blnVatYN = False
            Vat_Enabled_Flag = OPBILL.GetVatEnabledFlag(HttpContext.Current.Session("HoCode").ToString())
            ' This parses the template's table definitions. The [InvoiceDetails] table defines the
            ' columns of the procedure list.
            pl_PrintTableList = GenFxn.GetPrintTable(PrintHTML)
            ' GetCurrencyAsDt returns every currency marked as default. Only the first row
            ' returned is read below.
            dtDefaultCurrency = OPBILL.GetCurrencyAsDt
            ' If no currency row exists, Currancy and CoinNotation stay "" when the amount is
            ' written in words.
            If dtDefaultCurrency.Rows.Count > 0 Then
                ' Concatenating with "" turns a null column into an empty string, so a missing
                ' coin name leaves no text rather than throwing.
                Currancy = dtDefaultCurrency.Rows(0).Item("CURRANCY") & ""
                CoinNotation = dtDefaultCurrency.Rows(0).Item("COINNOTATION") & ""
            End If
            ' FillVisitdetails returns a row only when the visit serial, the patient number and
            ' the session hospital all match. Because ptno defaults to "", a call that does not
            ' pass it normally ends in the no-content branch.
            If dtHeader.Rows.Count > 0 Then
                ' The same session value that filtered the visit is printed as the hospital code.
                PrintHTML = PrintHTML.Replace("[Mh_Code]", Session("HoCode").ToString())
                PrintHTML = PrintHTML.Replace("[PatientNo]", dtHeader.Rows(0).Item("PT_NO").ToString())
                PrintHTML = PrintHTML.Replace("[PatientName]", dtHeader.Rows(0).Item("PTC_NAME").ToString())
                ' The query returns lower-case column names. DataTable column lookups are
                ' case-insensitive, so "AgeGender" finds agegender. The value comes from
                ' DataAccess.PatientAge, for example 36Y/F.
                PrintHTML = PrintHTML.Replace("[Age/Sex]", dtHeader.Rows(0).Item("AgeGender").ToString())
                ' A null date of birth leaves the [DOB] token in place.
                If Not IsDBNull(dtHeader.Rows(0).Item("PTD_DOB")) Then
                    ' The date's text is converted back to a Date under the current culture before
                    ' GetDateString formats it as dd/MM/yyyy with the invariant culture.
                    PrintHTML = PrintHTML.Replace("[DOB]", GenFxn.GetDateString(dtHeader.Rows(0).Item("PTD_DOB").ToString(), "dd/MM/yyyy"))
                End If
                ' When either address line is set, both lines are printed, joined by a comma. When
                ' both are empty, [Address] becomes "".
                If dtHeader.Rows(0).Item("ptc_loadd1").ToString() <> "" Or dtHeader.Rows(0).Item("PTC_LOADD2").ToString() <> "" Then
                    ' For example, address lines "12 Main St" and "" print as "12 Main St,". The
                    ' comma is added even when only one line is set.
                    PrintHTML = PrintHTML.Replace("[Address]", dtHeader.Rows(0).Item("PTC_LOADD1").ToString() & "," & dtHeader.Rows(0).Item("PTC_LOADD2").ToString())
                Else
                    PrintHTML = PrintHTML.Replace("[Address]", dtHeader.Rows(0).Item("PTC_LOADD1").ToString())
                End If
                ' There is no null check here. A null visit date gives "", which cannot be
                ' converted to a Date, so the Catch block is reached and no PDF is produced.
                PrintHTML = PrintHTML.Replace("[VisitDate]", GenFxn.GetDateString(dtHeader.Rows(0).Item("VSD_DATE").ToString(), "dd/MM/yyyy"))
                ' Insurance comes from a LEFT JOIN. A visit without insurance gives DBNull, and
                ' ToString turns that into "", so the insurance and policy tokens print empty.
                PrintHTML = PrintHTML.Replace("[InsurName]", dtHeader.Rows(0).Item("INC_DESC").ToString())
                PrintHTML = PrintHTML.Replace("[Mobile]", dtHeader.Rows(0).Item("PTC_MOBILE").ToString())
                PrintHTML = PrintHTML.Replace("[Email]", dtHeader.Rows(0).Item("PTC_EMAIL").ToString())
                PrintHTML = PrintHTML.Replace("[PolicName]", dtHeader.Rows(0).Item("POC_NAME").ToString())
                ' GetScheme returns "" when the scheme code matches no row, and also when the code
                ' is empty.
                PrintHTML = PrintHTML.Replace("[Scheme]", OPBILL.GetScheme(dtHeader.Rows(0).Item("SC_CODE").ToString()))
                PrintHTML = PrintHTML.Replace("[PatType]", dtHeader.Rows(0).Item("PTC_DESC").ToString())
                ' A single space differs from every category code the loop reads, including the ""
                ' that a null code becomes. The first processed row therefore always opens a
                ' category.
                blankTemp = " "
                ' These empty tables are replaced by the query results below.
                dtONE = New DataTable
                dtRefundBillDetails = New DataTable

                ' A list such as "D1,D2," becomes D1','D2. The trailing comma is removed first so
                ' that no empty item follows the last quote.
                DoCode = DoCode.TrimEnd(","c)
                DoCode = DoCode.Replace(",", "','")
                ' The SQL splits the text on "','" back into separate doctor codes, so D1','D2
                ' matches lines of doctors D1 and D2. An empty DoCode gives an empty array in
                ' PostgreSQL and matches no line. desctype "N" adds the doctor's name to every
                ' description. The lines come ordered by category code, then Rp_No, then line id,
                ' and the grouping below depends on that order.
                dtONE = OPBILL.GetConsolidatedApproximatePrint(vscslno, DoCode)

                ' strScheme keeps the rpc_scheme of the last processed line. After the table, it
                ' picks between the patient-payable and the claimed layout.
                strScheme = ""
                ' blnPrintCondi stays False until the first Package line. Until then none of the
                ' package flush blocks can run.
                blnPrintCondi = False
                ' The Credit column shows in OC mode and on credit visits, as its header does.
                blnCreditColumn = (flag = "OC" Or dtHeader.Rows(0).Item("opccacr").ToString() = "Credit")
                ' Pno numbers the items inside a package, starting at 1.
                Pno = 1
                ' With no lines, the header row and the row loop are skipped. The line totals stay
                ' 0, but the refunded tax read later can still make the final amount non-zero.
                If dtONE.Rows.Count > 0 Then
                    ' If the template defines no [InvoiceDetails] layout, an empty one comes back.
                    ' It has no fields, so no header cells are written and intCatCnt stays 0.
                    pl_PrintTable = pl_PrintTableList.GetPrintTable("[InvoiceDetails]")
                    ' The layout's TableStyle is placed as it is inside the style attribute.
                    sbrowDetails.AppendLine("<table id='tblproList'  cellspacing='0' cellpadding='2' style='" & pl_PrintTable.TableStyle & "'>")
                    sbrowDetails.AppendLine("<thead>")
                    ' The header row gets the layout's HeaderRowStyle.
                    sbrowDetails.AppendLine("      <tr style='" & pl_PrintTable.HeaderRowStyle & "' >")
                    ' The [InvoiceDetails] field list sets the column order and visibility. Each
                    ' header condition below has a matching condition in the row-building code,
                    ' and intCatCnt must equal the number of header cells emitted.
                    For Each PrintableRow In pl_PrintTable.Fields
                        ' A field marked N is left out here and in every row builder below, so
                        ' hidden columns never produce cells.
                        If PrintableRow.Visible = True Then
                            ' Field Ids are compared exactly, including case. An Id that matches
                            ' none of the branches gives no header cell and does not add to
                            ' intCatCnt.
                            Cat = PrintableRow.Id
                            If Cat = "Category" Then
                                intCatCnt = intCatCnt + 1
                                ' The field's own style is written first and the layout's default
                                ' cell style after it. Where both set the same CSS property, the
                                ' default cell style wins.
                                sbrowDetails.AppendLine("        <th style='" & PrintableRow.HeaderStyle & pl_PrintTable.HeaderDefaultCellStyle & "' >" & PrintableRow.Title & "</th>")
                            ElseIf Cat = "Description" Then
                                intCatCnt = intCatCnt + 1
                                sbrowDetails.AppendLine("        <th style='" & PrintableRow.HeaderStyle & pl_PrintTable.HeaderDefaultCellStyle & "' >" & PrintableRow.Title & "</th>")
                            ElseIf Cat = "Unit" Then
                                intCatCnt = intCatCnt + 1
                                sbrowDetails.AppendLine("        <th style='" & PrintableRow.HeaderStyle & pl_PrintTable.HeaderDefaultCellStyle & "'>" & PrintableRow.Title & "</th>")
                            ElseIf Cat = "Gross" Then
                                intCatCnt = intCatCnt + 1
                                sbrowDetails.AppendLine("        <th style='" & PrintableRow.HeaderStyle & pl_PrintTable.HeaderDefaultCellStyle & "'>" & PrintableRow.Title & "</th>")
                            ElseIf Cat = "Discount" Then
                                intCatCnt = intCatCnt + 1
                                sbrowDetails.AppendLine("        <th style='" & PrintableRow.HeaderStyle & pl_PrintTable.HeaderDefaultCellStyle & "'>" & PrintableRow.Title & "</th>")
                            ElseIf Cat = "Discount%" Then
                                intCatCnt = intCatCnt + 1
                                sbrowDetails.AppendLine("        <th style='" & PrintableRow.HeaderStyle & pl_PrintTable.HeaderDefaultCellStyle & "'>" & PrintableRow.Title & "</th>")
                            ElseIf Cat = "NetAmount" Then
                                intCatCnt = intCatCnt + 1
                                sbrowDetails.AppendLine("        <th style='" & PrintableRow.HeaderStyle & pl_PrintTable.HeaderDefaultCellStyle & "'>" & PrintableRow.Title & "</th>")
                            ElseIf Cat = "Copay" Then
                                ' blnVatYN is set False above and is not changed in this method,
                                ' so the Copay and Deduct header cells are left out. Their row
                                ' cells use the same test.
                                If blnVatYN = True Then
                                    intCatCnt = intCatCnt + 1
                                    sbrowDetails.AppendLine("        <th style='" & PrintableRow.HeaderStyle & pl_PrintTable.HeaderDefaultCellStyle & "'>" & PrintableRow.Title & "</th>")
                                End If
                            ElseIf Cat = "Deduct" Then
                                If blnVatYN = True Then
                                    intCatCnt = intCatCnt + 1
                                    sbrowDetails.AppendLine("        <th style='" & PrintableRow.HeaderStyle & pl_PrintTable.HeaderDefaultCellStyle & "'>" & PrintableRow.Title & "</th>")
                                End If
                            ElseIf Cat = "Credit" Then
                                ' In OC mode this column is titled Co-pay/Deduct. Otherwise it
                                ' appears, titled Credit, only when the visit's opccacr value is
                                ' "Credit".
                                If flag = "OC" Then
                                    intCatCnt = intCatCnt + 1
                                    ' The template's Title for this field is ignored. The header
                                    ' text is fixed by the mode.
                                    sbrowDetails.AppendLine("        <th style='" & PrintableRow.HeaderStyle & pl_PrintTable.HeaderDefaultCellStyle & "'>Co-pay/Deduct</th>")
                                ElseIf dtHeader.Rows(0).Item("opccacr").ToString() = "Credit" Then
                                    intCatCnt = intCatCnt + 1
                                    sbrowDetails.AppendLine("        <th style='" & PrintableRow.HeaderStyle & pl_PrintTable.HeaderDefaultCellStyle & "'>Credit</th>")
                                End If
                            ElseIf Cat = "Tax" Then
                                ' Tax and Tax% headers are written whenever the field is visible,
                                ' whatever the flag.
                                intCatCnt = intCatCnt + 1
                                sbrowDetails.AppendLine("        <th style='" & PrintableRow.HeaderStyle & pl_PrintTable.HeaderDefaultCellStyle & "'>" & PrintableRow.Title & "</th>")
                            ElseIf Cat = "Tax%" Then
                                intCatCnt = intCatCnt + 1
                                sbrowDetails.AppendLine("        <th style='" & PrintableRow.HeaderStyle & pl_PrintTable.HeaderDefaultCellStyle & "'>" & PrintableRow.Title & "</th>")
                            ElseIf Cat = "Cess" Then
                                intCatCnt = intCatCnt + 1
                                sbrowDetails.AppendLine("        <th style='" & PrintableRow.HeaderStyle & pl_PrintTable.HeaderDefaultCellStyle & "'>" & PrintableRow.Title & "</th>")
                            ElseIf Cat = "PatientPay" Then
                                ' The PatientPay header is left out in OC mode only.
                                If flag = "OC" Then
                                Else
                                    intCatCnt = intCatCnt + 1
                                    sbrowDetails.AppendLine("        <th style='" & PrintableRow.HeaderStyle & pl_PrintTable.HeaderDefaultCellStyle & "'>" & PrintableRow.Title & "</th>")
                                End If
                            End If
                        End If
                    Next
                    ' This closes the header row, and the body rows follow.
                    sbrowDetails.AppendLine("      </tr>")
                    sbrowDetails.AppendLine("     </thead>")
                    sbrowDetails.AppendLine("     <tbody >")

                    ' For example, take lines ordered as 01 Lab, 05 Package Rp_No 7, 05 Package
                    ' Rp_No 7, and 05 Package Rp_No 8. The output is the Lab title and its row,
                    ' then the Package title, the Rp_No 7 summary with items 1 and 2, and the
                    ' Rp_No 8 summary with item 1. The last of these is written by the end-of-rows
                    ' flush.
                    For i = 0 To dtONE.Rows.Count - 1
                        ' In TC mode, rows whose RPC_SCHEME is "N" are skipped entirely. They
                        ' appear neither in the table nor in any total.
                        If flag = "TC" And dtONE.Rows(i).Item("RPC_SCHEME").ToString = "N" Then
                        Else
                            ' IIf evaluates both arguments and returns an Object, so a null
                            ' becomes 0 and any other value is converted to Double on assignment.
                            tempGrossAmt = IIf(IsDBNull(dtONE.Rows(i).Item("GROAMT")), 0, dtONE.Rows(i).Item("GROAMT"))
                            tempDisc = IIf(IsDBNull(dtONE.Rows(i).Item("RPN_DISAMT")), 0, dtONE.Rows(i).Item("RPN_DISAMT"))
                            tempDeduct = IIf(IsDBNull(dtONE.Rows(i).Item("RPN_DEDUCT")), 0, dtONE.Rows(i).Item("RPN_DEDUCT"))
                            tempCoPayment = IIf(IsDBNull(dtONE.Rows(i).Item("RPN_COPAYMENT")), 0, dtONE.Rows(i).Item("RPN_COPAYMENT"))
                            tempCrAmt = IIf(IsDBNull(dtONE.Rows(i).Item("CRAMT")), 0, dtONE.Rows(i).Item("CRAMT"))
                            ' ToString turns a null code into "", so the IsDBNull test here never
                            ' sees DBNull. A null category code is compared as "".
                            tempPCC_Code = IIf(IsDBNull(dtONE.Rows(i).Item("PC_CODE").ToString()), "", dtONE.Rows(i).Item("PC_CODE").ToString())
                            tempPCC_Desc = IIf(IsDBNull(dtONE.Rows(i).Item("PCC_DESC")), "", dtONE.Rows(i).Item("PCC_DESC"))
                            ' Rp_No is kept as text. Lines without a package number give "", and
                            ' they still compare equal to one another.
                            tempRp_no = IIf(IsDBNull(dtONE.Rows(i).Item("Rp_No")), "", dtONE.Rows(i).Item("Rp_No"))
                            tempDisPerc = IIf(IsDBNull(dtONE.Rows(i).Item("Disper")), 0, dtONE.Rows(i).Item("Disper"))
                            TaxPer = IIf(IsDBNull(dtONE.Rows(i).Item("Taxper")), 0, dtONE.Rows(i).Item("Taxper"))
                            TotalTaxAmt = IIf(IsDBNull(dtONE.Rows(i).Item("Tottax")), 0, dtONE.Rows(i).Item("Tottax"))
                            tempPatPay = IIf(IsDBNull(dtONE.Rows(i).Item("Paypay")), 0, dtONE.Rows(i).Item("Paypay"))
                            ' This reads the same CRAMT column as tempCrAmt, because the lookup
                            ' ignores case. It is used only in the other-cash Credit cell.
                            temp_copayamt = IIf(IsDBNull(dtONE.Rows(i).Item("Cramt")), 0, dtONE.Rows(i).Item("Cramt"))
                            UnitPricech = IIf(IsDBNull(dtONE.Rows(i).Item("Taxch")), 0, dtONE.Rows(i).Item("Taxch"))
                            UnitPricecr = IIf(IsDBNull(dtONE.Rows(i).Item("Taxcr")), 0, dtONE.Rows(i).Item("Taxcr"))
                            tempCess = IIf(IsDBNull(dtONE.Rows(i).Item("Totcess")), 0, dtONE.Rows(i).Item("Totcess"))
                            tempCessch = IIf(IsDBNull(dtONE.Rows(i).Item("Cessch")), 0, dtONE.Rows(i).Item("Cessch"))
                            tempCesscr = IIf(IsDBNull(dtONE.Rows(i).Item("Cesscr")), 0, dtONE.Rows(i).Item("Cesscr"))
                            TempPatPayAmt = IIf(IsDBNull(dtONE.Rows(i).Item("rpn_ptpayable")), 0, dtONE.Rows(i).Item("rpn_ptpayable"))
                            If flag = "OC" Then
                                ' In OC mode, deduct and co-pay are also removed from the net
                                ' figure. For example, gross 1000, discount 100, deduct 50 and
                                ' co-pay 30 gives 820 in OC mode and 900 otherwise.
                                GrossPTP = tempGrossAmt - (tempDisc + tempDeduct + tempCoPayment)
                            Else
                                GrossPTP = tempGrossAmt - (tempDisc)
                            End If

                            ' This runs only for lines that pass the TC filter, so a skipped line
                            ' never changes strScheme.
                            strScheme = IIf(IsDBNull(dtONE.Rows(i).Item("rpc_scheme")), "", dtONE.Rows(i).Item("rpc_scheme"))
                            ' blankTemp starts as a single space, so the first row always counts
                            ' as a category change. After that it holds the previous row's
                            ' PC_CODE.
                            If blankTemp = tempPCC_Code Then
                            Else

                                ' A package's summary row is written only once its totals are
                                ' complete, which is when the category code changes, the Rp_No
                                ' changes or the last row is reached. At each of these points the
                                ' summary row goes out first, then the buffered item lines, and
                                ' then every package accumulator and Pno are reset so the next
                                ' package starts from zero.
                                If blnPrintCondi = True And sbPckItms.Length > 0 Then
                                    ' A package summary row uses the plain ItemRowStyle, without
                                    ' the fixed height of a category title row.
                                    sbrowDetails.AppendLine("<tr style='" & pl_PrintTable.ItemRowStyle & "' >")
                                    For Each RowItem In pl_PrintTable.Fields
                                        If RowItem.Visible = True Then
                                            item = RowItem.Id
                                            If item = "Category" Then
                                                If i = 0 Then
                                                    ' The alias is printed in bold with < and > escaped,
                                                    ' as in every Category cell that shows an alias.
                                                    sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "' ><b>" & IIf(IsDBNull(dtONE.Rows(i).Item("PDC_ALIAS")), "", dtONE.Rows(i).Item("PDC_ALIAS").ToString.Replace("<", "&lt;").Replace(">", "&gt;")) & "</b></td>")
                                                ElseIf i > 0 Then
                                                    ' At this point row i is the first row of the next
                                                    ' group, so the label for the finished package comes
                                                    ' from the previous row, i - 1.
                                                    sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "' ><b>" & IIf(IsDBNull(dtONE.Rows(i - 1).Item("PDC_ALIAS")), "", dtONE.Rows(i - 1).Item("PDC_ALIAS").ToString.Replace("<", "&lt;").Replace(">", "&gt;")) & "</b></td>")
                                                End If
                                            ElseIf item = "Description" Then
                                                ' The summary row leaves Description and Unit blank.
                                                ' The item lines that follow carry them.
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                            ElseIf item = "Unit" Then
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                            ElseIf item = "Gross" Then
                                                ' The fifth FormatNumber argument, False, turns off
                                                ' digit grouping. With decimalCount 2, 12345.5
                                                ' prints as 12345.50.
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(Gross, CInt(decimalCount), , , False) & "</td>")
                                            ElseIf item = "Discount" Then
                                                ' UnitDiscount is the sum of the package items'
                                                ' discount amounts.
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitDiscount, CInt(decimalCount), , , False) & "</td>")
                                            ElseIf item = "Discount%" Then
                                                ' Discount% stays blank in a summary row, because
                                                ' percentages of separate items are not added.
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                            ElseIf item = "NetAmount" Then
                                                ' Ngamt is the package's summed net figure. It
                                                ' includes deduct and co-pay only in OC mode, as
                                                ' GrossPTP does.
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(Ngamt, CInt(decimalCount), , , False) & "</td>")
                                            ElseIf item = "Copay" Then
                                                If (blnVatYN = True) Then
                                                    sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitCopay, CInt(decimalCount), , , False) & "</td>")
                                                End If
                                            ElseIf item = "Deduct" Then
                                                If (blnVatYN = True) Then
                                                    sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitPriceDeduct, CInt(decimalCount), , , False) & "</td>")
                                                End If
                                            ElseIf item = "Credit" And blnCreditColumn Then
                                                ' When blnCreditColumn is False, the Credit field
                                                ' matches no branch and no cell is written, so the
                                                ' rows keep the same width as the header.
                                                If flag = "OC" Then
                                                    ' In OC mode the summary's Credit cell shows deduct
                                                    ' plus co-pay. For example, 50 + 30 prints 80.00.
                                                    sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitCopayDeduct, CInt(decimalCount), , , False) & "</td>")
                                                Else
                                                    ' Otherwise it shows UnitCredit, the package's
                                                    ' summed CRAMT.
                                                    sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitCredit, CInt(decimalCount), , , False) & "</td>")
                                                End If
                                            ElseIf item = "Tax%" Then
                                                ' Tax% stays blank in summary rows, because rates of
                                                ' different items are not added.
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                            ElseIf item = "Tax" Then
                                                ' UnitTax is the sum of each item's charged plus
                                                ' credited tax.
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitTax, CInt(decimalCount), , , False) & "</td>")
                                            ElseIf item = "Cess" Then
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitCess, CInt(decimalCount), , , False) & "</td>")
                                            ElseIf item = "PatientPay" Then
                                                If flag = "OC" Then
                                                Else
                                                    ' The PatientPay cell of a package summary shows the
                                                    ' summed deduct plus co-pay. This is the same figure
                                                    ' as the OC Credit cell, not the patient pay used on
                                                    ' plain rows.
                                                    sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitCopayDeduct, CInt(decimalCount), , , False) & "</td>")
                                                End If
                                            End If
                                        End If
                                    Next
                                    sbrowDetails.AppendLine("</tr>")
                                    ' The buffered item lines go below their summary row, and then
                                    ' the buffer is emptied for the next package.
                                    sbrowDetails.AppendLine(sbPckItms.ToString)
                                    sbPckItms.Clear()
                                    ' All package accumulators go back to 0 and Pno to 1, so the
                                    ' next package's totals and numbering start again.
                                    Ngamt = 0
                                    UnitDiscount = 0
                                    UnitCopay = 0
                                    UnitPriceDeduct = 0
                                    Gross = 0
                                    UnitCredit = 0
                                    UnitCopayDeduct = 0
                                    UnitTax = 0
                                    UnitCess = 0
                                    totPatPay = 0
                                    Pno = 1
                                End If

                                ' blnPrintCondi becomes True at the first package row and is never
                                ' cleared. From then on, a change into the Package category adds
                                ' no further title row.
                                If (tempPCC_Desc) = "Package" And blnPrintCondi = True Then
                                Else
                                    ' The category title row adds a fixed 20px height to the
                                    ' layout's item row style.
                                    sbrowDetails.AppendLine("<tr style='" & pl_PrintTable.ItemRowStyle & " height:20px;' >")
                                    ' intCatCnt counts the header cells written above. Using it as
                                    ' the colspan lets the category title stretch across every
                                    ' visible column.
                                    sbrowDetails.AppendLine("<td colspan='" & intCatCnt & "' style='font-weight:bold;text-align:left;padding-top: 1px; padding-bottom: 2px;'>" & IIf(IsDBNull(dtONE.Rows(i).Item("PCC_DESC")), "", dtONE.Rows(i).Item("PCC_DESC")) & "</td>")
                                    ' When the title row is skipped, the next Package line joins
                                    ' the table directly below the previous package.
                                    sbrowDetails.AppendLine("</tr>")
                                End If

                            End If
                            ' Rows whose category description is "Package" are not written
                            ' straight into the table. Their amounts are added to the running
                            ' package totals and their item lines are buffered in sbPckItms, so
                            ' the summary row can be written above them.
                            If tempPCC_Desc = "Package" Then
                                ' Inside the same category, a change of Rp_No marks the start of a
                                ' new package. The earlier package is flushed here before the new
                                ' one's first item is added.
                                If blnPrintCondi = True And sbPckItms.Length > 0 And Not (tempRp_no = prevPCCode) Then
                                    ' This flush writes the same cells as the category-change
                                    ' flush above, but it runs when the Rp_No changes inside one
                                    ' category.
                                    sbrowDetails.AppendLine("<tr style='" & pl_PrintTable.ItemRowStyle & "' >")
                                    For Each RowItem In pl_PrintTable.Fields
                                        If RowItem.Visible = True Then
                                            item = RowItem.Id

                                            If item = "Category" Then
                                                If i = 0 Then
                                                    ' The Category label is escaped the same way as in
                                                    ' the other flush blocks.
                                                    sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "' ><b>" & IIf(IsDBNull(dtONE.Rows(i).Item("PDC_ALIAS")), "", dtONE.Rows(i).Item("PDC_ALIAS").ToString.Replace("<", "&lt;").Replace(">", "&gt;")) & "</b></td>")
                                                ElseIf i > 0 Then
                                                    ' Row i has already moved on to the next package, so
                                                    ' the finished package's label is taken from row i -
                                                    ' 1.
                                                    sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'><b>" & IIf(IsDBNull(dtONE.Rows(i - 1).Item("PDC_ALIAS")), "", dtONE.Rows(i - 1).Item("PDC_ALIAS").ToString.Replace("<", "&lt;").Replace(">", "&gt;")) & "</b></td>")
                                                End If
                                            ElseIf item = "Description" Then
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                            ElseIf item = "Unit" Then
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                            ElseIf item = "Gross" Then
                                                ' The summary Gross is the plain sum of the package
                                                ' items' gross amounts.
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(Gross, CInt(decimalCount), , , False) & "</td>")
                                            ElseIf item = "Discount" Then
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitDiscount, CInt(decimalCount), , , False) & "</td>")
                                            ElseIf item = "Discount%" Then
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                            ElseIf item = "NetAmount" Then
                                                ' Ngamt is the summed net figure, reset to 0 after
                                                ' each flush.
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(Ngamt, CInt(decimalCount), , , False) & "</td>")
                                            ElseIf item = "Copay" Then
                                                If (blnVatYN = True) Then
                                                    sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitCopay, CInt(decimalCount), , , False) & "</td>")
                                                End If
                                            ElseIf item = "Deduct" Then
                                                If (blnVatYN = True) Then
                                                    sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitPriceDeduct, CInt(decimalCount), , , False) & "</td>")
                                                End If
                                            ElseIf item = "Credit" And blnCreditColumn Then
                                                If flag = "OC" Then
                                                    sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitCopayDeduct, CInt(decimalCount), , , False) & "</td>")
                                                Else
                                                    sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitCredit, CInt(decimalCount), , , False) & "</td>")
                                                End If
                                            ElseIf item = "Tax%" Then
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                            ElseIf item = "Tax" Then
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitTax, CInt(decimalCount), , , False) & "</td>")
                                            ElseIf item = "Cess" Then
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitCess, CInt(decimalCount), , , False) & "</td>")
                                            ElseIf item = "PatientPay" Then
                                                If flag = "OC" Then
                                                Else
                                                    sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitCopayDeduct, CInt(decimalCount), , , False) & "</td>")
                                                End If
                                            End If
                                        End If
                                    Next
                                    sbrowDetails.AppendLine("</tr>")
                                    sbrowDetails.AppendLine(sbPckItms.ToString)
                                    sbPckItms.Clear()
                                    Ngamt = 0
                                    UnitDiscount = 0
                                    UnitCopay = 0
                                    Gross = 0
                                    UnitCredit = 0
                                    UnitCopayDeduct = 0
                                    UnitTax = 0
                                    UnitCess = 0
                                    UnitPriceDeduct = 0
                                    totPatPay = 0
                                    ' Resetting Pno here makes the first item of the new package
                                    ' get 1 and record its codes below.
                                    Pno = 1
                                End If

                                ' Pno = 1 means this is the package's first item. Its codes are
                                ' recorded straight away so the next row compares against this
                                ' package.
                                If Pno = 1 Then
                                    ' This records the package's category code before the item is
                                    ' buffered.
                                    blankTemp = tempPCC_Code
                                    ' prevPCCode holds an Rp_No, not a category code. The next
                                    ' line's Rp_No is compared with it.
                                    prevPCCode = tempRp_no
                                End If

                                ' From this point on the package flush checks apply.
                                blnPrintCondi = True
                                ' For example, items of gross 500 and 300 with discounts 50 and 0
                                ' give Gross 800, UnitDiscount 50 and, outside OC mode, Ngamt 750.
                                Ngamt += GrossPTP
                                UnitDiscount += tempDisc
                                UnitCopay += tempCoPayment
                                Gross += tempGrossAmt
                                ' UnitCredit sums CRAMT, which the non-OC Credit summary cell
                                ' prints.
                                UnitCredit += tempCrAmt
                                ' This column combines deduct and co-pay. For example, deduct 50
                                ' and co-pay 30 add 80.
                                UnitCopayDeduct = UnitCopayDeduct + tempDeduct + tempCoPayment
                                ' UnitPriceDeduct is printed only in the Copay/Deduct cells, which
                                ' blnVatYN keeps hidden.
                                UnitPriceDeduct += tempDeduct
                                ' TotalTaxAmt is taxch plus taxcr, computed in the query.
                                UnitTax += TotalTaxAmt
                                UnitCess += tempCess
                                ' totPatPay adds each item's rpn_ptpayable. It is reset at every
                                ' flush.
                                totPatPay += TempPatPayAmt
                                ' The money cells of each package item stay blank. The amounts
                                ' appear only in the package's summary row.
                                sbPckItms.AppendLine("<tr style='" & pl_PrintTable.ItemRowStyle & "' >")
                                ' Each package item gets one cell per visible field, following the
                                ' same visibility rules as the header, so its row lines up with
                                ' the summary.
                                For Each RowItem In pl_PrintTable.Fields
                                    If RowItem.Visible = True Then
                                        item = RowItem.Id
                                        If item = "Category" Then
                                            ' The Category cell of an item stays empty. The
                                            ' package's alias appears only in its summary row.
                                            sbPckItms.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                        ElseIf item = "Description" Then
                                            ' Items are numbered within their package (1., 2.,
                                            ' ...), and Pno goes back to 1 at every flush.
                                            sbPckItms.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "' >" & Pno & ". " & IIf(IsDBNull(dtONE.Rows(i).Item("PDC_DESC")), "", dtONE.Rows(i).Item("PDC_DESC")) & "")
                                            ' Pno is increased right after use. For example, the
                                            ' third item of a package is written as "3." and
                                            ' leaves Pno at 4.
                                            Pno += 1
                                            If dtONE.Rows(i).Item("CPT_CODE").ToString() <> "" Then
                                                ' A CPT code is added in parentheses after the
                                                ' description. An empty or null code adds nothing.
                                                sbPckItms.AppendLine("<span >(" & dtONE.Rows(i).Item("CPT_CODE").ToString() & ")</span>")
                                            End If
                                            ' An asterisk marks an item whose RPC_SCHEME is not
                                            ' "Y".
                                            If dtONE.Rows(i).Item("RPC_SCHEME").ToString() <> "Y" Then
                                                sbPckItms.AppendLine("<span style='font-weight:bold'>*</span>")
                                            End If
                                            sbPckItms.AppendLine("</td>")
                                        ElseIf item = "Unit" Then
                                            ' The quantity is written as it is read from the row,
                                            ' with no number formatting.
                                            sbPckItms.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & dtONE.Rows(i).Item("rpn_qty") & "</td>")
                                        ElseIf item = "Gross" Then
                                            sbPckItms.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                        ElseIf item = "Discount" Then
                                            sbPckItms.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                        ElseIf item = "Discount%" Then
                                            sbPckItms.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                        ElseIf item = "NetAmount" Then
                                            sbPckItms.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                        ElseIf item = "Copay" Then
                                            If blnVatYN = True Then
                                                sbPckItms.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                            End If
                                        ElseIf item = "Deduct" Then
                                            If blnVatYN = True Then
                                                sbPckItms.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                            End If
                                        ElseIf item = "Credit" Then
                                            If blnCreditColumn Then
                                                sbPckItms.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                            End If
                                        ElseIf item = "Tax%" Then
                                            sbPckItms.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                        ElseIf item = "Tax" Or item = "Cess" Then
                                            sbPckItms.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                        ElseIf item = "PatientPay" Then
                                            If flag = "OC" Then
                                            Else
                                                sbPckItms.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                            End If
                                        End If
                                    End If
                                Next
                                ' The finished item line stays in sbPckItms until its package is
                                ' flushed.
                                sbPckItms.AppendLine("</tr>")
                            Else
                                ' Each non-package line goes straight into the table as one row
                                ' with its own amounts.
                                sbrowDetails.AppendLine("<tr style='" & pl_PrintTable.ItemRowStyle & "' >")
                                For Each RowItem In pl_PrintTable.Fields
                                    If RowItem.Visible = True Then
                                        item = RowItem.Id
                                        If item = "Category" Then
                                            ' The alias has < and > escaped before it is inserted.
                                            sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & IIf(IsDBNull(dtONE.Rows(i).Item("PDC_ALIAS")), "", dtONE.Rows(i).Item("PDC_ALIAS").ToString.Replace("<", "&lt;").Replace(">", "&gt;")) & "</td>")
                                        ElseIf item = "Description" Then
                                            ' The Description cell uses a fixed inline style, not
                                            ' the field's ItemStyle or the layout's default cell
                                            ' style.
                                            If i = 0 Then
                                                sbrowDetails.AppendLine("<td style='width:25%;text-align:left;padding-top: 1px; padding-bottom: 2px;'>" & IIf(IsDBNull(dtONE.Rows(i).Item("PDC_DESC")), "", dtONE.Rows(i).Item("PDC_DESC").ToString.Replace("<", "&lt;").Replace(">", "&gt;")) & "")
                                            ElseIf i > 0 Then
                                                sbrowDetails.AppendLine("<td style='width:25%;text-align:left;padding-top: 1px; padding-bottom: 2px;'>" & IIf(IsDBNull(dtONE.Rows(i).Item("PDC_DESC")), "", dtONE.Rows(i).Item("PDC_DESC").ToString.Replace("<", "&lt;").Replace(">", "&gt;")) & "")
                                            End If
                                            ' As on package items, a non-empty CPT code follows
                                            ' the description in parentheses.
                                            If dtONE.Rows(i).Item("CPT_CODE").ToString() <> "" Then
                                                sbrowDetails.AppendLine("<span >(" & dtONE.Rows(i).Item("CPT_CODE").ToString() & ")</span>")
                                            End If
                                            ' blnOtherCashEnabled and blnNonInsuredService are set
                                            ' False above and not changed in this method. This
                                            ' test is therefore False here, and below only the
                                            ' final Else branches are taken.
                                            If (blnOtherCashEnabled = True Or blnNonInsuredService = True) AndAlso dtONE.Rows(i).Item("RPC_SCHEME").ToString() <> "Y" Then
                                                sbrowDetails.AppendLine("<span style='font-weight:bold'>*</span>")
                                            End If
                                            sbrowDetails.AppendLine("</td>")
                                        ElseIf item = "Unit" Then
                                            sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & dtONE.Rows(i).Item("rpn_qty") & "</td>")
                                        ElseIf item = "Gross" Then
                                            ' The line's gross amount is printed without digit
                                            ' grouping.
                                            sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(tempGrossAmt, CInt(decimalCount), , , False) & "</td>")
                                        ElseIf item = "Discount" Then
                                            sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(tempDisc, CInt(decimalCount), , , False) & "</td>")
                                        ElseIf item = "Discount%" Then
                                            ' Discount% uses the same decimal count as the
                                            ' amounts, while Tax% below always uses two decimals.
                                            sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(tempDisPerc, CInt(decimalCount), , , False) & "</td>")
                                        ElseIf item = "NetAmount" Then
                                            ' The net figure is gross minus discount, and in OC
                                            ' mode also minus deduct and co-pay.
                                            sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(GrossPTP, CInt(decimalCount), , , False) & "</td>")
                                        ElseIf item = "Copay" Then
                                            If (blnVatYN = True) Then
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(tempCoPayment, CInt(decimalCount), , , False) & "</td>")
                                            End If
                                        ElseIf item = "Deduct" Then
                                            If (blnVatYN = True) Then
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(tempDeduct, CInt(decimalCount), , , False) & "</td>")
                                            End If
                                        ElseIf item = "Credit" And blnCreditColumn Then
                                            ' Outside OC mode, Credit and PatientPay show patient
                                            ' pay plus the charged and credited tax and cess. For
                                            ' example, 100 + 5 + 3 + 1 + 0.5 gives 109.50 with two
                                            ' decimals.
                                            If flag = "OC" Then
                                                ' In OC mode the Credit cell shows the line's deduct
                                                ' plus co-pay. For example, 50 + 30 prints 80.00.
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(tempDeduct + tempCoPayment, CInt(decimalCount), , , False) & "</td>")
                                            ElseIf (blnOtherCashEnabled = True Or blnNonInsuredService = True) Then
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(temp_copayamt + UnitPricecr + tempCesscr, CInt(decimalCount), , , False) & "</td>")
                                            Else
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(tempPatPay + UnitPricech + UnitPricecr + tempCessch + tempCesscr, CInt(decimalCount), , , False) & "</td>")
                                            End If
                                        ElseIf item = "Tax%" Then
                                            ' Tax% is always printed with two decimals, unlike the
                                            ' other amounts, which follow decimalCount.
                                            sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(TaxPer, 2) & "</td>")
                                        ElseIf item = "Tax" Then
                                            ' Tax is the charged plus credited tax that the query
                                            ' adds up.
                                            sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(TotalTaxAmt, CInt(decimalCount), , , False) & "</td>")
                                        ElseIf item = "Cess" Then
                                            ' Cess is the charged plus credited cess that the
                                            ' query adds up.
                                            sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(tempCess, CInt(decimalCount), , , False) & "</td>")
                                        ElseIf item = "PatientPay" Then
                                            If flag = "OC" Then
                                            Else
                                                If (blnOtherCashEnabled = True Or blnNonInsuredService = True) Then
                                                    sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(tempPatPay + UnitPricech + tempCessch, CInt(decimalCount), , , False) & "</td>")
                                                Else
                                                    ' With both flags False, PatientPay shows the same
                                                    ' figure as the non-OC Credit cell.
                                                    sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(tempPatPay + UnitPricech + UnitPricecr + tempCessch + tempCesscr, CInt(decimalCount), , , False) & "</td>")
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                                ' This ends the plain line's row.
                                sbrowDetails.AppendLine("</tr>")
                            End If

                            ' These grand totals take in package rows and plain rows alike. They
                            ' are added after the row is rendered and do not depend on the
                            ' grouping.
                            NewTotalGrossPTP = NewTotalGrossPTP + GrossPTP
                            ' totalGross feeds [GrossAmt] and includes package lines as well as
                            ' plain lines.
                            totalGross = totalGross + tempGrossAmt
                            ' NewTotalTaxAmt includes charged and credited tax. The refunded tax
                            ' read after the loop is taken off it.
                            NewTotalTaxAmt = NewTotalTaxAmt + TotalTaxAmt
                            ' Only the charged part of the cess adds to [Cesstotal] and the
                            ' claimed amount. The credited cess does not.
                            newtotalCessch = newtotalCessch + tempCessch
                            ' NewTotalDeduct and NewTotalCoPayment feed [DeductAmt] and
                            ' [CopaymentAmt] outside OC mode.
                            NewTotalDeduct = NewTotalDeduct + tempDeduct
                            NewTotalCoPayment = NewTotalCoPayment + tempCoPayment
                            ' With blnOtherCashEnabled False, this test never holds, so
                            ' [NoninsuredAmt] prints as 0.
                            If ((dtONE.Rows(i).Item("RPC_SCHEME").ToString() <> "Y") And blnOtherCashEnabled = True) Then
                                ' Only non-scheme rows add to the non-insured total, and only when
                                ' other cash is enabled. Each such row adds its net amount minus
                                ' its refund, with a null refund counted as 0.
                                nmTotFeeLess = nmTotFeeLess + (CDec(GrossPTP) - CDec(IIf(IsDBNull(dtONE.Rows(i).Item("RPN_REFUND")), 0, dtONE.Rows(i).Item("RPN_REFUND"))))
                            End If
                            ' A null refund adds 0. The sum feeds [Refund] and is taken off the
                            ' net total after the loop.
                            nmTotRefund = nmTotRefund + (IIf(IsDBNull(dtONE.Rows(i).Item("RPN_REFUND")), 0, dtONE.Rows(i).Item("RPN_REFUND")))
                            ' The discounts are printed as [Discount].
                            nmTotDiscount = nmTotDiscount + CDec(tempDisc)

                            ' The current codes are kept so that the next row can detect a change
                            ' of category or package.
                            blankTemp = tempPCC_Code
                            ' The Rp_No is recorded for the next line's package check.
                            prevPCCode = tempRp_no
                            ' The last row can leave a package still pending because no later row
                            ' triggers the flush. It is written out here. The row is the package's
                            ' own last item, so the label comes from row i rather than i - 1.
                            If i = dtONE.Rows.Count - 1 And blnPrintCondi = True And sbPckItms.Length > 0 Then
                                ' This third flush writes the same cells as the other two, for the
                                ' package that the last line leaves pending.
                                sbrowDetails.AppendLine("<tr style='" & pl_PrintTable.ItemRowStyle & "' >")
                                For Each RowItem In pl_PrintTable.Fields
                                    If RowItem.Visible = True Then
                                        item = RowItem.Id
                                        If item = "Category" Then
                                            ' The label comes from row i, the last line, which
                                            ' belongs to the package being closed.
                                            sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "' ><b>" & IIf(IsDBNull(dtONE.Rows(i).Item("PDC_ALIAS")), "", dtONE.Rows(i).Item("PDC_ALIAS").ToString.Replace("<", "&lt;").Replace(">", "&gt;")) & "</b></td>")
                                        ElseIf item = "Description" Then
                                            sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                        ElseIf item = "Unit" Then
                                            sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                        ElseIf item = "Gross" Then
                                            ' Gross, Ngamt and the other sums now include the last
                                            ' line, because it was added before this check.
                                            sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(Gross, CInt(decimalCount), , , False) & "</td>")
                                        ElseIf item = "Discount" Then
                                            sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitDiscount, CInt(decimalCount), , , False) & "</td>")
                                        ElseIf item = "Discount%" Then
                                            sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                        ElseIf item = "NetAmount" Then
                                            sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(Ngamt, CInt(decimalCount), , , False) & "</td>")
                                        ElseIf item = "Copay" Then
                                            If (blnVatYN = True) Then
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitCopay, CInt(decimalCount), , , False) & "</td>")
                                            End If
                                        ElseIf item = "Deduct" Then
                                            If (blnVatYN = True) Then
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitPriceDeduct, CInt(decimalCount), , , False) & "</td>")
                                            End If
                                        ElseIf item = "Credit" And blnCreditColumn Then
                                            If flag = "OC" Then
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitCopayDeduct, CInt(decimalCount), , , False) & "</td>")
                                            Else
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitCredit, CInt(decimalCount), , , False) & "</td>")
                                            End If
                                        ElseIf item = "Tax%" Then
                                            sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'></td>")
                                        ElseIf item = "Tax" Then
                                            sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitTax, CInt(decimalCount), , , False) & "</td>")
                                        ElseIf item = "Cess" Then
                                            sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitCess, CInt(decimalCount), , , False) & "</td>")
                                        ElseIf item = "PatientPay" Then
                                            If flag = "OC" Then
                                            Else
                                                sbrowDetails.AppendLine("<td style='" & RowItem.ItemStyle & pl_PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(UnitCopayDeduct, CInt(decimalCount), , , False) & "</td>")
                                            End If
                                        End If
                                    End If
                                Next
                                sbrowDetails.AppendLine("</tr>")
                                sbrowDetails.AppendLine(sbPckItms.ToString)
                                sbPckItms.Clear()
                                Ngamt = 0
                                UnitDiscount = 0
                                UnitCopay = 0
                                Gross = 0
                                UnitCredit = 0
                                UnitCopayDeduct = 0
                                UnitTax = 0
                                UnitCess = 0
                                UnitPriceDeduct = 0
                                totPatPay = 0
                                Pno = 1
                            End If
                        End If
                    Next 'End of For Loop
                End If

                ' The table is closed after the loop, and the whole string replaces
                ' [InvoiceDetails] below.
                sbrowDetails.AppendLine("        </tbody></table>")

                ' The refunded tax covers every refunded line of the visit, not only the lines of
                ' the doctors in DoCode. It comes as one row per refund.
                dtRefundBillDetails = OPBILL.GetRefundBillDetail(vscslno)

                If dtRefundBillDetails.Rows.Count > 0 Then
                    ' The refunds are added over all rows, and nulls count as 0.
                    For refundRowCount = 0 To dtRefundBillDetails.Rows.Count - 1
                        ' A null refunded tax counts as 0. These values are subtracted from the
                        ' tax total both in [Taxtotal] and in the claimed amount.
                        refundTotalCh += IIf(IsDBNull(dtRefundBillDetails.Rows(refundRowCount).Item("rfn_tottaxch")), 0.0, dtRefundBillDetails.Rows(refundRowCount).Item("rfn_tottaxch"))
                        ' Charged and credited refunded tax are kept apart here and subtracted
                        ' together later.
                        refundTotalCr += IIf(IsDBNull(dtRefundBillDetails.Rows(refundRowCount).Item("rfn_tottaxcr")), 0.0, dtRefundBillDetails.Rows(refundRowCount).Item("rfn_tottaxcr"))
                    Next
                End If

                ' Refunds are taken off the net total. For example, net 900 with refunds of 50
                ' prints 850.
                NewTotalGrossPTP = NewTotalGrossPTP - nmTotRefund
                ' String.Replace changes every occurrence of the token, including the one at the
                ' start of the template's layout comment.
                PrintHTML = PrintHTML.Replace("[InvoiceDetails]", sbrowDetails.ToString())
                ' [GrossAmt] is the gross of every processed line, before any discount or refund.
                PrintHTML = PrintHTML.Replace("[GrossAmt]", FormatNumber(totalGross, CInt(decimalCount), , , False))
                PrintHTML = PrintHTML.Replace("[Discount]", FormatNumber(nmTotDiscount, CInt(decimalCount), , , False))
                ' [Refund] shows the refunds that have already been taken off the net total.
                PrintHTML = PrintHTML.Replace("[Refund]", FormatNumber(nmTotRefund, CInt(decimalCount), , , False))
                ' nmTotFeeLess stays 0 here, because the other-cash flag never changes.
                PrintHTML = PrintHTML.Replace("[NoninsuredAmt]", FormatNumber(nmTotFeeLess, CInt(decimalCount), , , False))
                ' In OC mode the bill-to-other label is filled in and the deduct and co-payment
                ' amounts print as 0.00 with empty labels.
                If flag <> "OC" Then
                    ' Outside OC mode the bill-to-other label is emptied and its amount fixed at
                    ' "0.00", whatever decimal count the other amounts use.
                    PrintHTML = PrintHTML.Replace("[Billother]", "")
                    PrintHTML = PrintHTML.Replace("[BillOtherAmt]", "0.00")
                    PrintHTML = PrintHTML.Replace("[DeductAmt]", FormatNumber(NewTotalDeduct, CInt(decimalCount), , , False))
                    PrintHTML = PrintHTML.Replace("[CopaymentAmt]", FormatNumber(NewTotalCoPayment, CInt(decimalCount), , , False))
                    PrintHTML = PrintHTML.Replace("[Deduct Amount]", "Deduct Amount")
                    PrintHTML = PrintHTML.Replace("[Co-Payment Amount]", "Co-Payment Amount")
                    ' [NetAmt] is the net after refunds. In the OC branch it is not replaced, and
                    ' neither are [Taxtotal], [Cesstotal] or [BillOtherAmt].
                    PrintHTML = PrintHTML.Replace("[NetAmt]", FormatNumber(NewTotalGrossPTP, CInt(decimalCount), , , False))
                    ' For example, tax 45 with refunded tax 3 charged and 2 credited prints 40.
                    PrintHTML = PrintHTML.Replace("[Taxtotal]", FormatNumber(NewTotalTaxAmt - (refundTotalCh + refundTotalCr), CInt(decimalCount), , , False))
                    ' Only the charged cess is added up here.
                    PrintHTML = PrintHTML.Replace("[Cesstotal]", FormatNumber(newtotalCessch, CInt(decimalCount), , , False))
                Else
                    ' In the OC branch only these labels and the fixed deduct and co-payment
                    ' amounts are filled.
                    PrintHTML = PrintHTML.Replace("[Billother]", "Billed To Other Insurance :")
                    PrintHTML = PrintHTML.Replace("[DeductAmt]", "0.00")
                    PrintHTML = PrintHTML.Replace("[CopaymentAmt]", "0.00")
                    PrintHTML = PrintHTML.Replace("[Deduct Amount]", "")
                    PrintHTML = PrintHTML.Replace("[Co-Payment Amount]", "")
                End If
                ' TempAmtClaimed is the single figure that the patient-payable or the claimed
                ' layout prints.
                Dim TempAmtClaimed As Double
                ' The claimed amount is net plus tax minus refunded tax plus charged cess. It is
                ' rounded to decimalCount so that the figure and the words agree. For example, 900
                ' + (45 - 5) + 9 = 949.00.
                TempAmtClaimed = CDbl(FormatNumber(NewTotalGrossPTP + (NewTotalTaxAmt - (refundTotalCh + refundTotalCr)) + newtotalCessch, CInt(decimalCount), , , False))
                ' strScheme holds the rpc_scheme of the last row processed, and it decides whether
                ' the whole amount is shown as patient payable or as claimed. When no row was
                ' processed it is "", and the amount is shown as patient payable.
                If strScheme <> "Y" Then
                    ' The amount goes to the patient-payable token, and the claimed amount prints
                    ' 0.00.
                    PrintHTML = PrintHTML.Replace("[PatientPayable]", FormatNumber(TempAmtClaimed, CInt(decimalCount), , , False))
                    PrintHTML = PrintHTML.Replace("[AmtClaimed]", "0.00")

                    Dim TempNetAmountInWordsValue As Double

                    ' The words are built from the absolute value, so a negative payable is
                    ' spelled without its sign while the figure keeps it.
                    TempNetAmountInWordsValue = Math.Abs(TempAmtClaimed)
                    ' This holds the amount in words, or "NIL".
                    Dim strSourceAmtTextAmt As String = ""
                    ' A zero amount is printed as "NIL" and NumberToWords is not called.
                    If TempNetAmountInWordsValue = 0 Then
                        strSourceAmtTextAmt = "NIL"
                    Else
                        ' For example, 949.00 with two decimals gives "Nine Hundred Forty Nine",
                        ' then the currency name, then "Only". No "and" part is added because the
                        ' coins are 0.
                        strSourceAmtTextAmt = GenFxn.NumberToWords(TempNetAmountInWordsValue, CInt(decimalCount), Currancy, CoinNotation, "")
                    End If
                    ' Only [PatientPaywords] is filled in this branch. [ClaimedAmtWords] is left
                    ' as it is.
                    PrintHTML = PrintHTML.Replace("[PatientPaywords]", strSourceAmtTextAmt)
                Else
                    ' In the claimed layout the patient pays nothing, and the whole amount goes to
                    ' [AmtClaimed].
                    PrintHTML = PrintHTML.Replace("[PatientPayable]", "0.00")
                    PrintHTML = PrintHTML.Replace("[AmtClaimed]", FormatNumber(TempAmtClaimed, CInt(decimalCount), , , False))
                    Dim strClaimedAmtTextAmt As String = ""
                    ' The claimed path also prints "NIL" for zero. It passes the signed amount to
                    ' NumberToWords.
                    If TempAmtClaimed = 0 Then
                        strClaimedAmtTextAmt = "NIL"
                    Else
                        ' NumberToWords takes the absolute value itself, so the sign is dropped
                        ' here too. The words match the patient-payable branch.
                        strClaimedAmtTextAmt = GenFxn.NumberToWords(TempAmtClaimed, CInt(decimalCount), Currancy, CoinNotation, "")
                    End If
                    ' Only [ClaimedAmtWords] is filled in this branch. [PatientPaywords] is left
                    ' as it is.
                    PrintHTML = PrintHTML.Replace("[ClaimedAmtWords]", strClaimedAmtTextAmt)
                End If
                ' The invoice time uses a 12-hour clock with an AM/PM marker.
                PrintHTML = PrintHTML.Replace("[InvioceDatetime]", GenFxn.GetLocalTime(DateTime.Now, "dd/MM/yyyy hh:mm:ss tt"))
                ' A new generator is made for each print and given the fully filled HTML.
                Pdfgen = New PDFGenerator()
                Pdfgen.SourceHtmlString = PrintHTML
                ' The file name goes down to the second on a 24-hour clock, so two prints in the
                ' same second share a name.
                fileName = "RES_" & DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf"

                ' The response is marked as PDF before the header and the bytes are written.
                Response.ContentType = "application/pdf"
                ' "inline" asks the browser to display the PDF instead of saving it.
                Response.AddHeader("content-disposition", "inline;filename=" & fileName)

                ' The PDF bytes are written to the response before the generator's error text is
                ' checked and before the print is recorded.
                Response.BinaryWrite(Pdfgen.GeneratePdfDocument(True))

                ' A generator error is only logged, together with the full HTML. The request
                ' carries on and the bill is still marked below.
                If Pdfgen.ErrorString <> "" Then
                    ' The method name is found through reflection, so the log entry names this
                    ' method.
                    GenFxn.AddToLogFile("PrintConsolidateBill ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    ", Exception Name: " & Pdfgen.ErrorString, Nothing, "", "")
                    ' The second entry logs the whole filled HTML, so one failed print can add a
                    ' large entry to the log file.
                    GenFxn.AddToLogFile("PrintConsolidateBill ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    ", Html Content: " & PrintHTML, Nothing, "", "")
                End If
                Pdfgen.DebugMode = False
                ' The bill is marked with "D" after streaming, whether or not the generator
                ' reported an error.
                OPBILL.UpdateBillForPrint(vscslno, "D")

            Else
                ' With no visit header row, no PDF is produced and the bill is not marked.
                DivNoContent.Visible = True
            End If
        Catch ex As Exception
            ' Exceptions are logged with the request URL and not rethrown, so the caller sees no
            ' error.
            GenFxn.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
