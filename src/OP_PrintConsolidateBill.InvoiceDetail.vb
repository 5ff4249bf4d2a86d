' Renders a detailed consolidated outpatient invoice as a PDF and streams it to the browser.
' PrintConsolidateBillDetail reads an HTML template and replaces its bracketed placeholders with
' values from a bill header row. It then builds an item table grouped by provider category, where
' package items sit under a subtotal row, and fills closing totals whose formulas depend on the
' flag argument. Header and item rows walk the same template field list with matching visibility
' and flag tests, so the cells line up with the header. After the PDF is written the print is
' recorded, an empty header shows DivNoContent, and any exception is logged and swallowed.
Imports System.IO
Imports System.Text
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.PdfGenerator

Partial Class OP_PrintConsolidateBill
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Takes opcslno, the key passed to every bill lookup and to the print counter, and flag. The
    ''' default "" gives the ordinary layout. "TC" and "OC" change the invoice number prefix, the
    ''' Copay, Deduct, Credit and PatientPay columns, which item rows appear and how the closing
    ''' totals are computed. Nothing is returned: the result is either the PDF written to Response,
    ''' or DivNoContent made visible when the header lookup returns no row.
    ''' </summary>
    Private Sub PrintConsolidateBillDetail(ByVal opcslno As String, Optional ByVal flag As String = "")
        Dim dtConsolidate As New DataTable
        Dim dtCurrency As DataTable
        ' htmlContent is the working copy of the template. String.Replace returns a new string, so
        ' every placeholder step below assigns its result back to this variable.
        Dim htmlContent As String = ""
        Dim gn As New GenFunction
        Dim opBillBll As New OPBillBLL
        ' rowstring collects the finished item table HTML, and rowstring2 buffers the rows of the
        ' current package group. The buffer is needed because a group's subtotal row is printed
        ' above its items, but its sums are complete only once the group ends. The items wait in
        ' rowstring2 and are appended right after the subtotal row when the group is flushed.
        Dim rowstring As New StringBuilder
        Dim rowstring2 As New StringBuilder
        Dim regBll As New RegistrationBLL
        rowstring.Append("")
        ' Rowstring1 holds the insurance block that replaces [InsuranceDetails]. It gets real
        ' content only for Credit bills.
        Dim Rowstring1 As New StringBuilder
        ' Both flags come from the first header row. InsuranceAvailable is set when INS_SLNO is
        ' not DBNull, and SchemeAvailable when SC_CODE is not DBNull. Together they decide
        ' billByDoc, the asterisk on ordinary items and which formula fills the Credit and
        ' PatientPay cells.
        Dim InsuranceAvailable As Boolean = False
        Dim SchemeAvailable As Boolean = False
        Dim currencyName As String = ""
        Dim coinNotation As String = ""
        ' ptList holds every table layout parsed from the template, and pt later takes the one
        ' named [InvoiceDetails].
        Dim ptList As New PrintTableList
        Dim pt As New PrintTable
        ' ColCount counts the header cells that are actually emitted, so that each category
        ' caption row can span the full table width through its colspan.
        Dim ColCount As Integer = 0

        Dim VatEnabled As String
        Dim dtAuthRight As DataTable
        Dim stream As StreamReader
        Dim dir As String
        Dim cfi As FileInfo
        Dim billByDoc As Boolean
        Dim rp_No As String
        Dim rowNum As Integer
        Dim desctype As String
        Dim employeeId As String
        ' subtotalwrite turns True at the first package item, and nothing in this method sets it
        ' back to False. From then on, every category change checks whether a package group is
        ' still waiting in rowstring2.
        Dim subtotalwrite As Boolean
        ' tempcategory and cmpcatgstr carry the previous item's PC_CODE and Rp_No. Comparing them
        ' with the current row's values is how the loop detects a new category or a new package.
        Dim ProviderCategory, ProviderCategoryCode, cmpcatgstr, tempcategory As String
        Dim getCount As Integer

        ' Per-row values read from each item: gettotamt feeds the Gross column, decamt the
        ' Discount column, CAR_AMT the Deduct column and opcopay the Copay column. Gtotalcredit is
        ' the row's CRAMT value despite its name, discper is the Discount% value, and the tax and
        ' cess values come with their Taxch/Taxcr and Cessch/Cesscr parts.
        Dim opcopay, Gtotalcredit, claimedamt, Totcessamt, cessch, cesscr, CAR_AMT, decamt, discper As Double
        Dim pctotalcess, pctotalcessch, pctotalcesscr As Double
        Dim gettotamt, totalcilamt, Activeptcreditandcopaydedu As Double
        ' Running sums. Gtotal, totdiscount, Gtotaltobe, Gtotalcopay, gtotaldeduct, Gtotalpaytptc,
        ' Gtotalpaytptd, Gtotaltax and Gtotalcess belong to the current package group and are
        ' zeroed at each flush. The pc-prefixed sums, GTaxch, GTaxcr, ResetTotAmt and
        ' Activeptcreditandcopaydedu cover the whole bill and feed the closing placeholders.
        Dim Gtotalcess, Gtotalcopay, Gtotalpaytptc, gtotaldeduct, totdiscount, Gtotal, Gtotaltobe, Gtotalpaytptd, Gtotaltax As Double
        Dim patientpayableonwords As Double
        Dim Gtotalpaytpt, PayToPatient, ResetTotAmt As Double
        Dim Tottotaxamt, TaxChg, TaxCr, Taxprecentage As Double
        Dim pctotaldeduct, pctotal, pctotalctraydc, pctotaltax, GTaxch, GTaxcr As Double

        ' Each PrintField loop variable serves one row kind built from the same field list:
        ' rowNumfiel for headers, TaxcategoryRow for subtotals on a category change, and
        ' TaxcategoryFirstRow for subtotals on a package change. TaxcategorymiddleRow builds
        ' buffered package items, ItemRow ordinary items, and TaxcategoryLastRow the final flush.
        Dim rowNumfiel As PrintField
        Dim TaxcategoryRow As PrintField
        Dim TaxcategoryFirstRow As PrintField
        Dim TaxcategorymiddleRow As PrintField
        Dim ItemRow As PrintField
        Dim TaxcategoryLastRow As PrintField

        ' The payment split values are filled only when the template asks for a payment split.
        Dim dtpayslit As DataTable
        Dim PaySplit As String
        Dim PaySplitTable As String

        Try
            spTitle.InnerText = ""
            ' The template is read from the Html folder under the application root. If the file is
            ' missing, OpenText throws and the Catch at the end logs it, so no PDF is written. The
            ' text is HTML-decoded before any placeholder is replaced.
            dir = Server.MapPath("~") & "\Html\"
            cfi = New FileInfo(dir & "OPInvoiceDetails.html")

            stream = cfi.OpenText()

            htmlContent = Server.HtmlDecode(stream.ReadToEnd())
            stream.Close()

            gn.HospitalInformation(htmlContent, "")

            dtAuthRight = regBll.Getauthright()

            ' dtConsolidate carries the bill header. Every header value below comes from its first
            ' row only, and an empty result skips straight to the DivNoContent branch.
            dtConsolidate = opBillBll.GetConsolidatedPrintPatient(opcslno, flag)
            billByDoc = False

            ' VatEnabled is looked up for the session's HoCode. Only the value "N" matters below:
            ' it hides the Customer Reg. No cell of the insurance block.
            VatEnabled = opBillBll.GetVatEnabledFlag(System.Web.HttpContext.Current.Session("HoCode").ToString())
            ' The visible columns, their order, titles and styles all come from the layouts
            ' described in the template, not from this method.
            ptList = gn.GetPrintTable(htmlContent)
            dtCurrency = opBillBll.GetCurrencyAsDt()

            ' CURRANCY (spelled as in the column) and COINNOTATION supply the unit names passed to
            ' NumberToWords. When there is no currency row, both stay empty.
            If dtCurrency.Rows.Count > 0 Then
                currencyName = dtCurrency.Rows(0).Item("CURRANCY") & ""
                coinNotation = dtCurrency.Rows(0).Item("COINNOTATION") & ""
            End If

            If dtConsolidate.Rows.Count > 0 Then
                If IsDBNull(dtConsolidate.Rows(0).Item("INS_SLNO")) = False Then
                    InsuranceAvailable = True
                End If
                If IsDBNull(dtConsolidate.Rows(0).Item("SC_CODE")) = False Then
                    SchemeAvailable = True
                End If
                htmlContent = htmlContent.Replace("[Mh_Code]", Session("HoCode").ToString)
                ' For "TC" and "OC", billByDoc keeps its False value, so the Copay and Deduct
                ' columns are left out of the header and every row. For other flags it becomes
                ' True when the header row has insurance or scheme details.
                If flag <> "TC" And flag <> "OC" Then
                    If InsuranceAvailable Or SchemeAvailable Then
                        billByDoc = True
                    Else
                        billByDoc = False
                    End If
                End If
                htmlContent = htmlContent.Replace("[PatientNo]", dtConsolidate.Rows(0).Item("PT_NO").ToString)
                ' Under "TC" the invoice number gets the prefix "OPA" in front of OP_NO. Every
                ' other flag prints OP_NO unchanged.
                If flag = "TC" Then
                    htmlContent = htmlContent.Replace("[InvoiceNo]", "OPA" & dtConsolidate.Rows(0).Item("OP_NO").ToString)
                Else
                    htmlContent = htmlContent.Replace("[InvoiceNo]", dtConsolidate.Rows(0).Item("OP_NO").ToString)
                End If

                htmlContent = htmlContent.Replace("[PatientName]", dtConsolidate.Rows(0).Item("PTC_NAME").ToString)

                htmlContent = htmlContent.Replace("[Age/Sex]", dtConsolidate.Rows(0).Item("Age").ToString)
                If IsDBNull(dtConsolidate.Rows(0).Item("PTD_DOB")) = False Then
                    htmlContent = htmlContent.Replace("[DOB]", gn.GetDateString(CDate(dtConsolidate.Rows(0).Item("PTD_DOB").ToString), "dd/MM/yyyy"))
                End If
                ' When either address line is non-empty, the two are joined with a comma, so "12
                ' Main Rd" and "" print as "12 Main Rd,".
                If dtConsolidate.Rows(0).Item("ptc_loadd1").ToString <> "" Or dtConsolidate.Rows(0).Item("PTC_LOADD2").ToString <> "" Then
                    htmlContent = htmlContent.Replace("[Address]", dtConsolidate.Rows(0).Item("PTC_LOADD1").ToString & "," & dtConsolidate.Rows(0).Item("PTC_LOADD2").ToString)
                Else
                    htmlContent = htmlContent.Replace("[Address]", dtConsolidate.Rows(0).Item("PTC_LOADD1").ToString)
                End If
                ' Credit bills show the payment type as "Credit-" followed by CUC_NAME. Other
                ' types print opccacr alone, and the same opccacr text also fills [InvoiceType].
                If dtConsolidate.Rows(0).Item("opccacr").ToString = "Credit" Then
                    htmlContent = htmlContent.Replace("[Paymenttype]", dtConsolidate.Rows(0).Item("opccacr").ToString & "-" & dtConsolidate.Rows(0).Item("CUC_NAME").ToString)
                Else
                    htmlContent = htmlContent.Replace("[Paymenttype]", dtConsolidate.Rows(0).Item("opccacr").ToString)
                End If
                ' The invoice date and time both come from the OPD_DATE value: once formatted as
                ' dd/MM/yyyy, and once as a 12-hour clock with AM/PM.
                htmlContent = htmlContent.Replace("[InvoiceDate]", gn.GetDateString(CDate(dtConsolidate.Rows(0).Item("opd_date").ToString), "dd/MM/yyyy"))
                htmlContent = htmlContent.Replace("[InvoiceTime]", gn.GetDateString(CDate(dtConsolidate.Rows(0).Item("OPD_DATE")), "hh:mm:ss tt"))
                htmlContent = htmlContent.Replace("[VisitDate]", gn.GetDateString(CDate(dtConsolidate.Rows(0).Item("visitdate").ToString), "dd/MM/yyyy"))
                htmlContent = htmlContent.Replace("[Doctor]", dtConsolidate.Rows(0).Item("DOC_NAME").ToString)
                htmlContent = htmlContent.Replace("[InvoiceType]", dtConsolidate.Rows(0).Item("opccacr").ToString)
                htmlContent = htmlContent.Replace("[NationalID]", dtConsolidate.Rows(0).Item("NATIONALID").ToString)
                ' A non-empty EmployeeID shows the employee label and name, and otherwise both
                ' placeholders are cleared.
                employeeId = IIf(IsDBNull(dtConsolidate.Rows(0).Item("EmployeeID")) = True, "", dtConsolidate.Rows(0).Item("EmployeeID"))
                If employeeId <> "" Then
                    htmlContent = htmlContent.Replace("[StaffCredit]", "Employee Name")
                    htmlContent = htmlContent.Replace("[StaffName]", IIf(IsDBNull(dtConsolidate.Rows(0).Item("EmpName")) = True, "", dtConsolidate.Rows(0).Item("EmpName")))
                Else
                    htmlContent = htmlContent.Replace("[StaffCredit]", "")
                    htmlContent = htmlContent.Replace("[StaffName]", "")
                End If

                Dim dtTemplateRight As New DataTable
                Dim Domain As New MenuBLL
                Dim isPrintOriginal As Boolean = False
                ' The user's OP menu rights are fetched with the session's HoCode, UserCode and
                ' UserName. A user who holds the ALLOW_ORIGINAL_CONSOLIDATE_PRINT entry never sees
                ' the Duplicate Bill label.
                dtTemplateRight = Domain.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "OP", "S", "")
                If dtTemplateRight.Select("CMENU_UNIQUEID='ALLOW_ORIGINAL_CONSOLIDATE_PRINT'", "").Length > 0 Then
                    isPrintOriginal = True
                End If

                ' Other users see "Duplicate Bill" when GetPrintCount for this bill with type "D"
                ' returns more than 1. A count of 1 prints clean, and 2 or more prints the label.
                ' The count is read before the UpdateBillForPrint call with the same "D" type at
                ' the end of this method.
                If isPrintOriginal = False Then
                    getCount = opBillBll.GetPrintCount(opcslno, "D")
                    If getCount > 1 Then
                        htmlContent = htmlContent.Replace("[DuplicateBill]", "Duplicate Bill")
                    Else
                        htmlContent = htmlContent.Replace("[DuplicateBill]", "")
                    End If
                Else
                    htmlContent = htmlContent.Replace("[DuplicateBill]", "")
                End If


                ' Credit bills get a two-row table with the insurance company, policy or card
                ' number, policy name and, unless VatEnabled is "N", the customer registration
                ' number from Cuc_Gstin. Empty values leave their cells blank rather than removing
                ' them, so the block keeps its fixed layout.
                If dtConsolidate.Rows(0).Item("opccacr").ToString = "Credit" Then
                    Rowstring1.AppendLine("<table  class='PatientInfo' width='100%'>")
                    Rowstring1.AppendLine("<tr>")
                    Rowstring1.AppendLine("<td style='width:15%'>Insurance</td>")
                    If dtConsolidate.Rows(0).Item("INC_DESC").ToString <> "" Then
                        Rowstring1.AppendLine("<td colspan='3' style='text-align:left;width:35%;'><b>" & dtConsolidate.Rows(0).Item("INC_DESC").ToString & "</b></td> ")
                    Else
                        Rowstring1.AppendLine("<td colspan='3' style='text-align:left;width:35%;'></td> ")
                    End If
                    Rowstring1.AppendLine("<td style='width:15%'> Policy/Card No</td>")
                    If dtConsolidate.Rows(0).Item("INS_POLICYNO").ToString <> "" Then
                        Rowstring1.AppendLine("<td style='text-align:left;width:35%;'><b>" & dtConsolidate.Rows(0).Item("INS_POLICYNO").ToString & "</b></td>")
                    Else
                        Rowstring1.AppendLine("<td style='text-align:left;width:35%;'></td>")
                    End If
                    Rowstring1.AppendLine("</tr>")
                    Rowstring1.AppendLine("<tr>")
                    Rowstring1.AppendLine("<td> Policy Name</td>")
                    If dtConsolidate.Rows(0).Item("poc_name").ToString <> "" Then
                        Rowstring1.AppendLine("<td colspan='3' style='text-align:left;'><b>" & dtConsolidate.Rows(0).Item("poc_name").ToString & "</b></td>")
                    Else
                        Rowstring1.AppendLine("<td colspan='3'></td>")
                    End If
                    ' With VatEnabled "N", three empty cells take the place of the label and value
                    ' pair.
                    If VatEnabled <> "N" Then
                        Rowstring1.AppendLine("<td>Customer Reg. No</td>")
                        Rowstring1.AppendLine("<td style='text-align:left;'><b>" & dtConsolidate.Rows(0).Item("Cuc_Gstin").ToString & "</b></td>")
                    Else
                        Rowstring1.AppendLine("<td></td>")
                        Rowstring1.AppendLine("<td></td>")
                        Rowstring1.AppendLine("<td></td>")
                    End If

                    Rowstring1.AppendLine("</tr>")
                    Rowstring1.AppendLine("</table>")
                Else
                    Rowstring1.AppendLine("")
                End If
                ' For non-credit bills Rowstring1 holds only a line break, so the
                ' [InsuranceDetails] area is effectively empty.
                htmlContent = htmlContent.Replace("[InsuranceDetails]", Rowstring1.ToString)
                desctype = "N"
                ' The template itself switches the item query. A template that contains the
                ' DocnameInVisitOnly=Y marker comment passes "Y" to GetConsolidatedPrint, and any
                ' other template passes "N".
                If htmlContent.Contains("<!--[DocnameInVisitOnly=Y]-->") Then
                    desctype = "Y"
                End If

                ' tempcategory starts as a single space, so the first item's PC_CODE differs from
                ' it and opens the first category caption. subtotalwrite is still False at that
                ' point, so no subtotal is attempted.
                tempcategory = " "
                Dim dtOpConsolidatedPrint As DataTable
                dtOpConsolidatedPrint = New DataTable
                dtOpConsolidatedPrint = opBillBll.GetConsolidatedPrint(opcslno, desctype)
                subtotalwrite = False
                ' rowNum numbers the items inside a package group and goes back to 1 after every
                ' flush.
                rowNum = 1

                If dtOpConsolidatedPrint.Rows.Count > 0 Then
                    pt = ptList.GetPrintTable("[InvoiceDetails]")
                    ' The table style and header row style come from the [InvoiceDetails] layout.
                    ' Each visible field adds one header cell, and ColCount is raised in exactly
                    ' those places so the two stay equal.
                    rowstring.AppendLine("<table id='tblproList'  cellspacing='0' cellpadding='2' style='" & pt.TableStyle & "'>")
                    rowstring.AppendLine("<thead>")
                    rowstring.AppendLine("      <tr style='" & pt.HeaderRowStyle & "' >")
                    ' A field whose Id is not one of the names below adds nothing to the header.
                    ' Every row builder ignores it too, so it produces no column at all.
                    For Each rowNumfiel In pt.Fields
                        If rowNumfiel.Visible = True Then
                            Dim headerId As String = rowNumfiel.Id
                            Select Case headerId
                                Case "Category"
                                    ColCount += 1
                                    rowstring.AppendLine("        <th style='" & rowNumfiel.HeaderStyle & pt.HeaderDefaultCellStyle & "' >" & rowNumfiel.Title & "</th>")
                                Case "Description"
                                    ColCount += 1
                                    rowstring.AppendLine("        <th style='" & rowNumfiel.HeaderStyle & pt.HeaderDefaultCellStyle & "' >" & rowNumfiel.Title & "</th>")
                                Case "Unit"
                                    ColCount += 1
                                    rowstring.AppendLine("        <th style='" & rowNumfiel.HeaderStyle & pt.HeaderDefaultCellStyle & "'>" & rowNumfiel.Title & "</th>")
                                Case "Gross"
                                    ColCount += 1
                                    rowstring.AppendLine("        <th style='" & rowNumfiel.HeaderStyle & pt.HeaderDefaultCellStyle & "'>" & rowNumfiel.Title & "</th>")
                                Case "Discount"
                                    ColCount += 1
                                    rowstring.AppendLine("        <th style='" & rowNumfiel.HeaderStyle & pt.HeaderDefaultCellStyle & "'>" & rowNumfiel.Title & "</th>")
                                Case "Discount%"
                                    ColCount += 1
                                    rowstring.AppendLine("        <th style='" & rowNumfiel.HeaderStyle & pt.HeaderDefaultCellStyle & "'>" & rowNumfiel.Title & "</th>")
                                Case "NetAmount"
                                    ColCount += 1
                                    rowstring.AppendLine("        <th style='" & rowNumfiel.HeaderStyle & pt.HeaderDefaultCellStyle & "'>" & rowNumfiel.Title & "</th>")
                                ' The Copay and Deduct headers appear only when billByDoc is True.
                                ' Every row builder repeats this test, so the cell count matches
                                ' the header.
                                Case "Copay"
                                    If billByDoc Then
                                        ColCount += 1
                                        rowstring.AppendLine("        <th style='" & rowNumfiel.HeaderStyle & pt.HeaderDefaultCellStyle & "'>" & rowNumfiel.Title & "</th>")
                                    End If
                                Case "Deduct"
                                    If billByDoc Then
                                        ColCount += 1
                                        rowstring.AppendLine("        <th style='" & rowNumfiel.HeaderStyle & pt.HeaderDefaultCellStyle & "'>" & rowNumfiel.Title & "</th>")
                                    End If
                                ' The Credit header ignores the template title. It reads "Credit"
                                ' for "TC" and for credit bills, reads "Co-pay/Deduct" for "OC",
                                ' and is left out for other non-credit bills.
                                Case "Credit"
                                    If flag = "TC" Then
                                        ColCount += 1
                                        rowstring.AppendLine("        <th style='" & rowNumfiel.HeaderStyle & pt.HeaderDefaultCellStyle & "'>Credit</th>")
                                    ElseIf flag = "OC" Then
                                        ColCount += 1
                                        rowstring.AppendLine("        <th style='" & rowNumfiel.HeaderStyle & pt.HeaderDefaultCellStyle & "'>Co-pay/Deduct</th>")
                                    ElseIf dtConsolidate.Rows(0).Item("opccacr").ToString = "Credit" Then
                                        ColCount += 1
                                        rowstring.AppendLine("        <th style='" & rowNumfiel.HeaderStyle & pt.HeaderDefaultCellStyle & "'>Credit</th>")
                                    End If
                                Case "Tax"
                                    ColCount += 1
                                    rowstring.AppendLine("        <th style='" & rowNumfiel.HeaderStyle & pt.HeaderDefaultCellStyle & "'>" & rowNumfiel.Title & "</th>")
                                Case "Tax%"
                                    ColCount += 1
                                    rowstring.AppendLine("        <th style='" & rowNumfiel.HeaderStyle & pt.HeaderDefaultCellStyle & "'>" & rowNumfiel.Title & "</th>")
                                Case "Cess"
                                    ColCount += 1
                                    rowstring.AppendLine("        <th style='" & rowNumfiel.HeaderStyle & pt.HeaderDefaultCellStyle & "'>" & rowNumfiel.Title & "</th>")
                                ' PatientPay is dropped for "TC" and "OC": Continue For moves to
                                ' the next field without adding a cell, and the row builders do
                                ' the same.
                                Case "PatientPay"
                                    If flag = "TC" Then
                                        Continue For
                                    End If
                                    If flag = "OC" Then
                                        Continue For
                                    End If
                                    ColCount += 1
                                    rowstring.AppendLine("        <th style='" & rowNumfiel.HeaderStyle & pt.HeaderDefaultCellStyle & "'>" & rowNumfiel.Title & "</th>")
                            End Select
                        End If
                    Next
                    rowstring.AppendLine("      </tr>")
                    rowstring.AppendLine("     </thead>")
                    rowstring.AppendLine("     <tbody >")

                    ' Each item row is either skipped, buffered as part of a package group, or
                    ' written out directly with its amounts. Every row that is not skipped then
                    ' adds to the whole-bill totals at the bottom of the loop.
                    For cattempRow As Integer = 0 To dtOpConsolidatedPrint.Rows.Count - 1

                        ' Under "TC", rows whose RPC_SCHEME is "N" are skipped before any total is
                        ' touched. They appear nowhere on the invoice and add nothing to any sum.
                        If flag = "TC" And dtOpConsolidatedPrint.Rows(cattempRow).Item("RPC_SCHEME").ToString = "N" Then
                            Continue For
                        End If

                        ' DBNull amounts read as 0 and DBNull text reads as "". Gtotalcredit and
                        ' Gtotalpaytpt both read the CRAMT column, because looking up a DataRow
                        ' column by name ignores case.
                        gettotamt = IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("GROAMT")), 0, dtOpConsolidatedPrint.Rows(cattempRow).Item("GROAMT"))
                        decamt = IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("RPN_DISAMT")), 0, dtOpConsolidatedPrint.Rows(cattempRow).Item("RPN_DISAMT"))
                        CAR_AMT = IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("RPN_DEDUCT")), 0, dtOpConsolidatedPrint.Rows(cattempRow).Item("RPN_DEDUCT"))
                        opcopay = IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("RPN_COPAYMENT")), 0, dtOpConsolidatedPrint.Rows(cattempRow).Item("RPN_COPAYMENT"))
                        Gtotalcredit = IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("CRAMT")), 0, dtOpConsolidatedPrint.Rows(cattempRow).Item("CRAMT"))

                        ProviderCategoryCode = IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("PC_CODE").ToString), "", dtOpConsolidatedPrint.Rows(cattempRow).Item("PC_CODE").ToString)
                        ' ProviderCategory, the PCC_DESC text, decides package handling by an
                        ' exact match on "Package". ProviderCategoryCode, the PC_CODE, decides
                        ' when a category changes.
                        ProviderCategory = IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("PCC_DESC")), "", dtOpConsolidatedPrint.Rows(cattempRow).Item("PCC_DESC"))
                        rp_No = IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("Rp_No")), "", dtOpConsolidatedPrint.Rows(cattempRow).Item("Rp_No"))
                        ' discper and Taxprecentage are only printed in their percentage columns.
                        ' They are never summed, so subtotal rows leave those cells blank.
                        discper = IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("Disper")), 0, dtOpConsolidatedPrint.Rows(cattempRow).Item("Disper"))
                        Taxprecentage = IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("Taxper")), 0, dtOpConsolidatedPrint.Rows(cattempRow).Item("Taxper"))
                        Tottotaxamt = IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("Tottax")), 0, dtOpConsolidatedPrint.Rows(cattempRow).Item("Tottax"))
                        PayToPatient = IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("Paypay")), 0, dtOpConsolidatedPrint.Rows(cattempRow).Item("Paypay"))
                        Gtotalpaytpt = IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("Cramt")), 0, dtOpConsolidatedPrint.Rows(cattempRow).Item("Cramt"))
                        TaxChg = IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("Taxch")), 0, dtOpConsolidatedPrint.Rows(cattempRow).Item("Taxch"))
                        TaxCr = IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("Taxcr")), 0, dtOpConsolidatedPrint.Rows(cattempRow).Item("Taxcr"))
                        Totcessamt = IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("Totcess")), 0, dtOpConsolidatedPrint.Rows(cattempRow).Item("Totcess"))
                        cessch = IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("Cessch")), 0, dtOpConsolidatedPrint.Rows(cattempRow).Item("Cessch"))
                        cesscr = IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("Cesscr")), 0, dtOpConsolidatedPrint.Rows(cattempRow).Item("Cesscr"))
                        ' The net amount depends on the flag. Take gross 100, discount 10, credit
                        ' 60, deduct 5 and copay 15. "TC" gives 100 - (10 + 60) = 30, "OC" gives
                        ' 100 - (10 + 5 + 15) = 70, and any other flag gives 100 - 10 = 90.
                        If flag = "TC" Then
                            totalcilamt = gettotamt - (decamt + Gtotalcredit)
                        ElseIf flag = "OC" Then
                            totalcilamt = gettotamt - (decamt + CAR_AMT + opcopay)
                        Else
                            totalcilamt = gettotamt - decamt
                        End If
                        ' A new PC_CODE ends the current category. If a package group is still
                        ' buffered, its subtotal row and items are written first and the group
                        ' sums and numbering reset. A caption row for the new category follows.
                        If tempcategory <> ProviderCategoryCode Then
                            If subtotalwrite And rowstring2.Length > 0 Then
                                rowstring.AppendLine("<tr style='" & pt.ItemRowStyle & "' >")
                                For Each TaxcategoryRow In pt.Fields
                                    If TaxcategoryRow.Visible = True Then
                                        Dim rowsDoc As String = TaxcategoryRow.Id
                                        Select Case rowsDoc
                                            Case "Category"
                                                ' The subtotal's Category cell takes PDC_ALIAS from
                                                ' the previous row. The current row already belongs
                                                ' to the new category, while the group being closed
                                                ' ended one row earlier.
                                                If cattempRow = 0 Then
                                                    rowstring.AppendLine("<td style='" & TaxcategoryRow.ItemStyle & pt.ItemDefaultCellStyle & "' ><b>" & IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("PDC_ALIAS")) = True, "", dtOpConsolidatedPrint.Rows(cattempRow).Item("PDC_ALIAS").ToString.Replace("<", "&lt;").Replace(">", "&gt;")) & "</b></td>")
                                                ElseIf cattempRow > 0 Then
                                                    rowstring.AppendLine("<td style='" & TaxcategoryRow.ItemStyle & pt.ItemDefaultCellStyle & "' ><b>" & IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow - 1).Item("PDC_ALIAS")) = True, "", dtOpConsolidatedPrint.Rows(cattempRow - 1).Item("PDC_ALIAS").ToString.Replace("<", "&lt;").Replace(">", "&gt;")) & "</b></td>")
                                                End If
                                            Case "Description"
                                                rowstring.AppendLine("<td style='" & TaxcategoryRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                            Case "Unit"
                                                rowstring.AppendLine("<td style='" & TaxcategoryRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                            Case "Gross"
                                                ' Subtotal cells print the group sums: Gross from
                                                ' Gtotal, Discount from totdiscount, NetAmount from
                                                ' Gtotaltobe, and so on. Description, Unit and the
                                                ' percentage columns stay blank.
                                                rowstring.AppendLine("<td style='" & TaxcategoryRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotal, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            Case "Discount"
                                                rowstring.AppendLine("<td style='" & TaxcategoryRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(totdiscount, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            Case "Discount%"
                                                rowstring.AppendLine("<td style='" & TaxcategoryRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                            Case "NetAmount"
                                                rowstring.AppendLine("<td style='" & TaxcategoryRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotaltobe, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            Case "Copay"
                                                If billByDoc Then
                                                    rowstring.AppendLine("<td style='" & TaxcategoryRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalcopay, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                                End If
                                            Case "Deduct"
                                                If billByDoc Then
                                                    rowstring.AppendLine("<td style='" & TaxcategoryRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(gtotaldeduct, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                                End If
                                            ' In a subtotal, the Credit cell shows the summed
                                            ' CRAMT for "TC" and for credit bills. For "OC" it
                                            ' shows Gtotalpaytptd, the summed deduct plus copay,
                                            ' which matches the per-item Credit cell under "OC".
                                            Case "Credit"
                                                If flag = "TC" Then
                                                    rowstring.AppendLine("<td style='" & TaxcategoryRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalpaytptc, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                                ElseIf flag = "OC" Then
                                                    rowstring.AppendLine("<td style='" & TaxcategoryRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalpaytptd, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                                ElseIf dtConsolidate.Rows(0).Item("opccacr").ToString = "Credit" Then
                                                    rowstring.AppendLine("<td style='" & TaxcategoryRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalpaytptc, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                                End If
                                            Case "Tax%"
                                                rowstring.AppendLine("<td style='" & TaxcategoryRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                            Case "Tax"
                                                rowstring.AppendLine("<td style='" & TaxcategoryRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotaltax, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            Case "Cess"
                                                rowstring.AppendLine("<td style='" & TaxcategoryRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalcess, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            ' The subtotal PatientPay cell shows Gtotalpaytptd,
                                            ' the group's deduct plus copay sum.
                                            Case "PatientPay"
                                                If flag = "TC" Then
                                                    Continue For
                                                End If
                                                If flag = "OC" Then
                                                    Continue For
                                                End If
                                                rowstring.AppendLine("<td style='" & TaxcategoryRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalpaytptd, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                        End Select
                                    End If
                                Next
                                ' The subtotal row goes out before the buffered items. The buffer
                                ' is then cleared and every group sum zeroed, so the next group
                                ' starts from nothing, and rowNum returns to 1 to restart the
                                ' numbering.
                                rowstring.AppendLine("</tr>")
                                rowstring.AppendLine(rowstring2.ToString)
                                rowstring2.Clear()
                                Gtotaltobe = 0
                                totdiscount = 0
                                Gtotalcopay = 0
                                gtotaldeduct = 0
                                Gtotal = 0
                                Gtotalpaytptc = 0
                                Gtotalpaytptd = 0
                                Gtotaltax = 0
                                Gtotalcess = 0
                                rowNum = 1
                            End If
                            ' The caption row spans ColCount columns. It is left out only when the
                            ' new row is a Package and some package item has already been seen. A
                            ' Package caption therefore appears only before the first package item
                            ' of the bill.
                            If Not (ProviderCategory = "Package" And subtotalwrite) Then
                                rowstring.AppendLine("<tr style='" & pt.ItemRowStyle & " height:20px;' >")
                                rowstring.AppendLine("<td colspan='" & ColCount & "' style='font-weight:bold;text-align:left;padding-top: 1px; padding-bottom: 2px;'>" & IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("PCC_DESC")), "", dtOpConsolidatedPrint.Rows(cattempRow).Item("PCC_DESC")) & "</td>")
                                rowstring.AppendLine("</tr>")
                            End If
                        End If

                        ' Rows whose PCC_DESC is exactly "Package" are grouped by Rp_No. Their
                        ' amounts go into the group sums, and their row goes into rowstring2
                        ' without amounts, to be printed under a single subtotal row.
                        If ProviderCategory = "Package" Then
                            ' A different Rp_No within the Package category closes the previous
                            ' package here. If the category itself changed, the flush above has
                            ' already emptied rowstring2, so this test is False and the group is
                            ' not written twice.
                            If subtotalwrite And rowstring2.Length > 0 And rp_No <> cmpcatgstr Then
                                rowstring.AppendLine("<tr style='" & pt.ItemRowStyle & "' >")
                                For Each TaxcategoryFirstRow In pt.Fields
                                    If TaxcategoryFirstRow.Visible = True Then
                                        Dim rowsDoc As String = TaxcategoryFirstRow.Id
                                        Select Case rowsDoc
                                            Case "Category"
                                                If cattempRow = 0 Then
                                                    rowstring.AppendLine("<td style='" & TaxcategoryFirstRow.ItemStyle & pt.ItemDefaultCellStyle & "' ><b>" & IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("PDC_ALIAS")) = True, "", dtOpConsolidatedPrint.Rows(cattempRow).Item("PDC_ALIAS").ToString.Replace("<", "&lt;").Replace(">", "&gt;")) & "</b></td>")
                                                ElseIf cattempRow > 0 Then
                                                    ' The alias again comes from the previous row, which
                                                    ' is the last item of the package being closed.
                                                    rowstring.AppendLine("<td style='" & TaxcategoryFirstRow.ItemStyle & pt.ItemDefaultCellStyle & "'><b>" & IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow - 1).Item("PDC_ALIAS")) = True, "", dtOpConsolidatedPrint.Rows(cattempRow - 1).Item("PDC_ALIAS").ToString.Replace("<", "&lt;").Replace(">", "&gt;")) & "</b></td>")
                                                End If
                                            Case "Description"
                                                rowstring.AppendLine("<td style='" & TaxcategoryFirstRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                            Case "Unit"
                                                rowstring.AppendLine("<td style='" & TaxcategoryFirstRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                            Case "Gross"
                                                rowstring.AppendLine("<td style='" & TaxcategoryFirstRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotal, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            Case "Discount"
                                                rowstring.AppendLine("<td style='" & TaxcategoryFirstRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(totdiscount, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            Case "Discount%"
                                                rowstring.AppendLine("<td style='" & TaxcategoryFirstRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                            Case "NetAmount"
                                                rowstring.AppendLine("<td style='" & TaxcategoryFirstRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotaltobe, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            Case "Copay"
                                                If billByDoc Then
                                                    rowstring.AppendLine("<td style='" & TaxcategoryFirstRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalcopay, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                                End If
                                            Case "Deduct"
                                                If billByDoc Then
                                                    rowstring.AppendLine("<td style='" & TaxcategoryFirstRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(gtotaldeduct, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                                End If
                                            Case "Credit"
                                                If flag = "TC" Then
                                                    rowstring.AppendLine("<td style='" & TaxcategoryFirstRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalpaytptc, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                                ElseIf flag = "OC" Then
                                                    rowstring.AppendLine("<td style='" & TaxcategoryFirstRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalpaytptd, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                                ElseIf dtConsolidate.Rows(0).Item("opccacr").ToString = "Credit" Then
                                                    rowstring.AppendLine("<td style='" & TaxcategoryFirstRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalpaytptc, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                                End If
                                            Case "Tax%"
                                                rowstring.AppendLine("<td style='" & TaxcategoryFirstRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                            Case "Tax"
                                                rowstring.AppendLine("<td style='" & TaxcategoryFirstRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotaltax, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            Case "Cess"
                                                rowstring.AppendLine("<td style='" & TaxcategoryFirstRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalcess, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            Case "PatientPay"
                                                If flag = "TC" Then
                                                    Continue For
                                                End If
                                                If flag = "OC" Then
                                                    Continue For
                                                End If
                                                rowstring.AppendLine("<td style='" & TaxcategoryFirstRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalpaytptd, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                        End Select
                                    End If
                                Next
                                rowstring.AppendLine("</tr>")
                                rowstring.AppendLine(rowstring2.ToString)
                                rowstring2.Clear()
                                Gtotaltobe = 0
                                totdiscount = 0
                                Gtotalcopay = 0
                                Gtotal = 0
                                Gtotalpaytptc = 0
                                Gtotalpaytptd = 0
                                Gtotaltax = 0
                                Gtotalcess = 0
                                gtotaldeduct = 0
                                rowNum = 1
                            End If
                            ' rowNum is 1 only for the first item of a group, so that row records
                            ' the category code and Rp_No that later rows are compared with.
                            If rowNum = 1 Then
                                tempcategory = ProviderCategoryCode
                                cmpcatgstr = rp_No
                            End If
                            subtotalwrite = True

                            ' Group sums: Gtotaltobe takes the flag-dependent net, Gtotalpaytptc
                            ' the credit, and Gtotalpaytptd the deduct plus copay. For two items
                            ' with nets of 90 and 45, Gtotaltobe becomes 135.
                            Gtotaltobe += totalcilamt
                            totdiscount += decamt
                            Gtotalcopay += opcopay
                            Gtotal += gettotamt
                            Gtotalpaytptc += Gtotalcredit
                            Gtotalpaytptd = Gtotalpaytptd + CAR_AMT + opcopay
                            gtotaldeduct += CAR_AMT
                            Gtotaltax += Tottotaxamt
                            Gtotalcess += Totcessamt

                            ' A buffered item row carries only the running number, description,
                            ' CPT code, scheme marker and quantity. Every amount cell is empty,
                            ' because the subtotal row above it holds the amounts.
                            rowstring2.AppendLine("<tr style='" & pt.ItemRowStyle & "' >")
                            For Each TaxcategorymiddleRow In pt.Fields
                                If TaxcategorymiddleRow.Visible = True Then
                                    Dim rowsDoc As String = TaxcategorymiddleRow.Id
                                    Select Case rowsDoc
                                        Case "Category"
                                            rowstring2.AppendLine("<td style='" & TaxcategorymiddleRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                        Case "Description"
                                            ' The description is prefixed with rowNum, so three
                                            ' items in one package print as "1. ", "2. " and "3.
                                            ' ".
                                            rowstring2.AppendLine("<td style='" & TaxcategorymiddleRow.ItemStyle & pt.ItemDefaultCellStyle & "' >" & rowNum & ". " & IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("PDC_DESC")) = True, "", dtOpConsolidatedPrint.Rows(cattempRow).Item("PDC_DESC")) & "")
                                            rowNum += 1
                                            If dtOpConsolidatedPrint.Rows(cattempRow).Item("CPT_CODE").ToString <> "" Then
                                                rowstring2.AppendLine("<span >(" & dtOpConsolidatedPrint.Rows(cattempRow).Item("CPT_CODE").ToString & ")</span>")
                                            End If
                                            ' In package rows, the asterisk marks any item whose
                                            ' RPC_SCHEME is not "Y", whatever the bill's insurance
                                            ' state. Ordinary rows add it only on insured or
                                            ' scheme bills.
                                            If dtOpConsolidatedPrint.Rows(cattempRow).Item("RPC_SCHEME").ToString <> "Y" Then
                                                rowstring2.AppendLine("<span style='font-weight:bold'>*</span>")
                                            End If

                                            rowstring2.AppendLine("</td>")
                                        Case "Unit"
                                            ' The quantity is printed as stored, without the
                                            ' decimalCount formatting used for amounts.
                                            rowstring2.AppendLine("<td style='" & TaxcategorymiddleRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & dtOpConsolidatedPrint.Rows(cattempRow).Item("rpn_qty") & "</td>")
                                        Case "Gross"
                                            rowstring2.AppendLine("<td style='" & TaxcategorymiddleRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                        Case "Discount"
                                            rowstring2.AppendLine("<td style='" & TaxcategorymiddleRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                        Case "Discount%"
                                            rowstring2.AppendLine("<td style='" & TaxcategorymiddleRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                        Case "NetAmount"
                                            rowstring2.AppendLine("<td style='" & TaxcategorymiddleRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                        Case "Copay"
                                            If billByDoc Then
                                                rowstring2.AppendLine("<td style='" & TaxcategorymiddleRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                            End If
                                        Case "Deduct"
                                            If billByDoc Then
                                                rowstring2.AppendLine("<td style='" & TaxcategorymiddleRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                            End If
                                        Case "Credit"
                                            If flag = "TC" Then
                                                rowstring2.AppendLine("<td style='" & TaxcategorymiddleRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                            ElseIf flag = "OC" Then
                                                rowstring2.AppendLine("<td style='" & TaxcategorymiddleRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                            ElseIf dtConsolidate.Rows(0).Item("opccacr").ToString = "Credit" Then
                                                rowstring2.AppendLine("<td style='" & TaxcategorymiddleRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                            End If
                                        Case "Tax%"
                                            rowstring2.AppendLine("<td style='" & TaxcategorymiddleRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                        Case "Tax", "Cess"
                                            rowstring2.AppendLine("<td style='" & TaxcategorymiddleRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                        Case "PatientPay"
                                            If flag = "TC" Then
                                                Continue For
                                            End If
                                            If flag = "OC" Then
                                                Continue For
                                            End If
                                            rowstring2.AppendLine("<td style='" & TaxcategorymiddleRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                    End Select
                                End If
                            Next
                            rowstring2.AppendLine("</tr>")

                        Else
                            ' Non-package rows are written straight into rowstring with their own
                            ' amounts and no buffering.
                            rowstring.AppendLine("<tr style='" & pt.ItemRowStyle & "' >")

                            For Each ItemRow In pt.Fields
                                If ItemRow.Visible = True Then
                                    Dim rowsDoc As String = ItemRow.Id
                                    Select Case rowsDoc
                                        Case "Category"
                                            rowstring.AppendLine("<td style='" & ItemRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("PDC_ALIAS")) = True, "", dtOpConsolidatedPrint.Rows(cattempRow).Item("PDC_ALIAS").ToString.Replace("<", "&lt;").Replace(">", "&gt;")) & "</td>")
                                        Case "Description"
                                            ' The Description cell uses a fixed inline style
                                            ' instead of the field's ItemStyle. Both branches
                                            ' build the same text from the current row.
                                            If cattempRow = 0 Then
                                                rowstring.AppendLine("<td style='width:25%;text-align:left;padding-top: 1px; padding-bottom: 2px;'>" & IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("PDC_DESC")) = True, "", dtOpConsolidatedPrint.Rows(cattempRow).Item("PDC_DESC").ToString.Replace("<", "&lt;").Replace(">", "&gt;")) & "")
                                            ElseIf cattempRow > 0 Then
                                                rowstring.AppendLine("<td style='width:25%;text-align:left;padding-top: 1px; padding-bottom: 2px;'>" & IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("PDC_DESC")) = True, "", dtOpConsolidatedPrint.Rows(cattempRow).Item("PDC_DESC").ToString.Replace("<", "&lt;").Replace(">", "&gt;")) & "")
                                            End If

                                            If dtOpConsolidatedPrint.Rows(cattempRow).Item("CPT_CODE").ToString <> "" Then
                                                rowstring.AppendLine("<span >(" & dtOpConsolidatedPrint.Rows(cattempRow).Item("CPT_CODE").ToString & ")</span>")
                                            End If
                                            ' On insured or scheme bills, an asterisk follows the
                                            ' description of items whose RPC_SCHEME is not "Y".
                                            If InsuranceAvailable Or SchemeAvailable Then
                                                If dtOpConsolidatedPrint.Rows(cattempRow).Item("RPC_SCHEME").ToString <> "Y" Then
                                                    rowstring.AppendLine("<span style='font-weight:bold'>*</span>")
                                                End If
                                            End If
                                            rowstring.AppendLine("</td>")
                                        Case "Unit"
                                            rowstring.AppendLine("<td style='" & ItemRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & dtOpConsolidatedPrint.Rows(cattempRow).Item("rpn_qty") & "</td>")
                                        Case "Gross"
                                            ' Gross, Discount and NetAmount show this row's
                                            ' values. NetAmount is the flag-dependent net computed
                                            ' above.
                                            rowstring.AppendLine("<td style='" & ItemRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(gettotamt, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                        Case "Discount"
                                            rowstring.AppendLine("<td style='" & ItemRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(decamt, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                        Case "Discount%"
                                            rowstring.AppendLine("<td style='" & ItemRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(discper, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                        Case "NetAmount"
                                            rowstring.AppendLine("<td style='" & ItemRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(totalcilamt, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                        Case "Copay"
                                            If billByDoc Then
                                                rowstring.AppendLine("<td style='" & ItemRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(opcopay, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            End If
                                        Case "Deduct"
                                            If billByDoc Then
                                                rowstring.AppendLine("<td style='" & ItemRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(CAR_AMT, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            End If
                                        ' The item Credit cell varies by case. "TC" shows the
                                        ' CRAMT credit, and "OC" shows deduct plus copay. Insured
                                        ' or scheme credit bills show credit plus Taxcr plus
                                        ' Cesscr (80 + 4 + 1 = 85). Plain credit bills show
                                        ' PayToPatient with all four tax and cess parts (20 + 2 +
                                        ' 4 + 0.5 + 1 = 27.5). Insured or scheme bills that are
                                        ' not credit emit no cell, and their header has none
                                        ' either.
                                        Case "Credit"
                                            If flag = "TC" Then
                                                rowstring.AppendLine("<td style='" & ItemRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalcredit, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            ElseIf flag = "OC" Then
                                                rowstring.AppendLine("<td style='" & ItemRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(CAR_AMT + opcopay, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            ElseIf InsuranceAvailable Or SchemeAvailable Then
                                                If dtConsolidate.Rows(0).Item("opccacr").ToString = "Credit" Then
                                                    rowstring.AppendLine("<td style='" & ItemRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalpaytpt + TaxCr + cesscr, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                                End If
                                            ElseIf dtConsolidate.Rows(0).Item("opccacr").ToString = "Credit" Then
                                                rowstring.AppendLine("<td style='" & ItemRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(PayToPatient + TaxChg + TaxCr + cessch + cesscr, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            End If
                                        Case "Tax%"
                                            ' Tax% is always formatted with two decimals, while
                                            ' the amounts use decimalCount.
                                            rowstring.AppendLine("<td style='" & ItemRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Taxprecentage, 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                                        Case "Tax"
                                            rowstring.AppendLine("<td style='" & ItemRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Tottotaxamt, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                        Case "Cess"
                                            rowstring.AppendLine("<td style='" & ItemRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Totcessamt, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                        Case "PatientPay"
                                            If flag = "TC" Then
                                                Continue For
                                            End If
                                            If flag = "OC" Then
                                                Continue For
                                            End If
                                            ' On insured or SC_CODE bills the patient share is the
                                            ' charged parts only. Without those details the credit
                                            ' parts are added too, and a credit bill leaves its
                                            ' PatientPay cell empty.
                                            If InsuranceAvailable Or SchemeAvailable Then
                                                rowstring.AppendLine("<td style='" & ItemRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(PayToPatient + TaxChg + cessch, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            Else
                                                If dtConsolidate.Rows(0).Item("opccacr").ToString = "Credit" Then
                                                    rowstring.AppendLine("<td style='" & ItemRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                                    Continue For
                                                End If
                                                rowstring.AppendLine("<td style='" & ItemRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(PayToPatient + TaxChg + TaxCr + cessch + cesscr, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            End If
                                    End Select
                                End If
                            Next
                            rowstring.AppendLine("</tr>")
                        End If
                        ' These whole-bill totals grow for every row that was not skipped, package
                        ' or ordinary. After the loop they feed [GrossAmt], [Discount], [NetAmt],
                        ' [Taxtotal] and [Cesstotal].
                        pctotalctraydc += totalcilamt
                        pctotal += gettotamt
                        pctotaltax += Tottotaxamt
                        GTaxch += TaxChg
                        GTaxcr += TaxCr
                        pctotalcess += Totcessamt
                        pctotalcessch += cessch
                        pctotalcesscr += cesscr
                        ' On insured bills, items whose RPC_SCHEME is not "Y" add their net minus
                        ' their refund to Activeptcreditandcopaydedu, which fills [NoninsuredAmt].
                        ' A net of 90 with a refund of 10 adds 80. Bills with only scheme details
                        ' leave it at 0.
                        If dtOpConsolidatedPrint.Rows(cattempRow).Item("RPC_SCHEME").ToString <> "Y" And InsuranceAvailable Then
                            Activeptcreditandcopaydedu += CDec(totalcilamt) - Convert.ToDecimal(IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("RPN_REFUND")), 0, dtOpConsolidatedPrint.Rows(cattempRow).Item("RPN_REFUND")))
                        End If

                        ' Refunds from every row are summed into ResetTotAmt. After the loop they
                        ' are taken off the net total and used in the "TC" and "OC" NetAmt
                        ' formulas.
                        ResetTotAmt += IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("RPN_REFUND")), 0, dtOpConsolidatedPrint.Rows(cattempRow).Item("RPN_REFUND"))
                        pctotaldeduct += CDec(decamt)
                        ' After each row, tempcategory and cmpcatgstr take this row's values, so
                        ' the next row is compared against it.
                        tempcategory = ProviderCategoryCode
                        cmpcatgstr = rp_No
                        ' The last row closes any package group still buffered, since no later row
                        ' will trigger a flush. Here the label goes in the Category cell and
                        ' comes from this row, which belongs to the group.
                        If cattempRow = dtOpConsolidatedPrint.Rows.Count - 1 And subtotalwrite And rowstring2.Length > 0 Then
                            rowstring.AppendLine("<tr style='" & pt.ItemRowStyle & "' >")
                            For Each TaxcategoryLastRow In pt.Fields
                                If TaxcategoryLastRow.Visible = True Then
                                    Dim rowsDoc As String = TaxcategoryLastRow.Id
                                    Select Case rowsDoc
                                        Case "Category"
                                            rowstring.AppendLine("<td style='" & TaxcategoryLastRow.ItemStyle & pt.ItemDefaultCellStyle & "' ><b>" & IIf(IsDBNull(dtOpConsolidatedPrint.Rows(cattempRow).Item("PDC_ALIAS")) = True, "", dtOpConsolidatedPrint.Rows(cattempRow).Item("PDC_ALIAS").ToString.Replace("<", "&lt;").Replace(">", "&gt;")) & "</b></td>")
                                        Case "Description"
                                            rowstring.AppendLine("<td style='" & TaxcategoryLastRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                        Case "Unit"
                                            rowstring.AppendLine("<td style='" & TaxcategoryLastRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                        Case "Gross"
                                            rowstring.AppendLine("<td style='" & TaxcategoryLastRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotal, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                        Case "Discount"
                                            rowstring.AppendLine("<td style='" & TaxcategoryLastRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(totdiscount, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                        Case "Discount%"
                                            rowstring.AppendLine("<td style='" & TaxcategoryLastRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                        Case "NetAmount"
                                            rowstring.AppendLine("<td style='" & TaxcategoryLastRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotaltobe, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                        Case "Copay"
                                            If billByDoc Then
                                                rowstring.AppendLine("<td style='" & TaxcategoryLastRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalcopay, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            End If
                                        Case "Deduct"
                                            If billByDoc Then
                                                rowstring.AppendLine("<td style='" & TaxcategoryLastRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(gtotaldeduct, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            End If
                                        Case "Credit"
                                            If flag = "TC" Then
                                                rowstring.AppendLine("<td style='" & TaxcategoryLastRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalpaytptc, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            ElseIf flag = "OC" Then
                                                rowstring.AppendLine("<td style='" & TaxcategoryLastRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalpaytptd, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            ElseIf dtConsolidate.Rows(0).Item("opccacr").ToString = "Credit" Then
                                                rowstring.AppendLine("<td style='" & TaxcategoryLastRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalpaytptc, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                            End If
                                        Case "Tax%"
                                            rowstring.AppendLine("<td style='" & TaxcategoryLastRow.ItemStyle & pt.ItemDefaultCellStyle & "'></td>")
                                        Case "Tax"
                                            rowstring.AppendLine("<td style='" & TaxcategoryLastRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotaltax, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                        Case "Cess"
                                            rowstring.AppendLine("<td style='" & TaxcategoryLastRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalcess, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                        Case "PatientPay"
                                            If flag = "TC" Then
                                                Continue For
                                            End If
                                            If flag = "OC" Then
                                                Continue For
                                            End If
                                            rowstring.AppendLine("<td style='" & TaxcategoryLastRow.ItemStyle & pt.ItemDefaultCellStyle & "'>" & FormatNumber(Gtotalpaytptd, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                    End Select
                                End If

                            Next
                            rowstring.AppendLine("</tr>")
                            rowstring.AppendLine(rowstring2.ToString)
                            rowstring2.Clear()
                            Gtotaltobe = 0
                            totdiscount = 0
                            Gtotalcopay = 0
                            Gtotal = 0
                            Gtotalpaytptc = 0
                            Gtotalpaytptd = 0
                            Gtotaltax = 0
                            Gtotalcess = 0
                            gtotaldeduct = 0
                            rowNum = 1
                        End If
                    Next
                End If
                ' The table is closed after the loop, and the whole table then replaces the
                ' [InvoiceDetails] placeholder.
                rowstring.AppendLine("        </tbody></table>")
                ' pctotalctraydc becomes the net after refunds. Nets summing to 500 with refunds
                ' of 20 give 480, which is used for [NetAmt] when the flag is neither "TC" nor
                ' "OC".
                pctotalctraydc -= ResetTotAmt
                htmlContent = htmlContent.Replace("[InvoiceDetails]", rowstring.ToString)
                ' [Discount] shows pctotaldeduct, the sum of the item discounts.
                htmlContent = htmlContent.Replace("[GrossAmt]", FormatNumber(pctotal, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                htmlContent = htmlContent.Replace("[Discount]", FormatNumber(pctotaldeduct, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                htmlContent = htmlContent.Replace("[Refund]", FormatNumber(Convert.ToDouble(dtConsolidate.Rows(0).Item("OPN_REFUND").ToString), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                htmlContent = htmlContent.Replace("[NoninsuredAmt]", FormatNumber(Activeptcreditandcopaydedu, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                ' Under "TC" with OPC_COPAYDED_SPLIT "Y", the claimed amount comes from
                ' OPN_COPAYDED_CREDIT and the other-insurance amount from OPN_cREDIT. Deduct,
                ' copay, advance and patient payable print as 0.00. Because [LessAdv] and
                ' [PatientPayable] are replaced here first, the later replacements find nothing
                ' left to change.
                If flag = "TC" Then
                    If dtConsolidate.Rows(0).Item("OPC_COPAYDED_SPLIT") = "Y" Then
                        If dtConsolidate.Rows(0).Item("OPN_COPAYDED_CREDIT").ToString <> "" Then
                            htmlContent = htmlContent.Replace("[AmtClaimed]", FormatNumber(Convert.ToDouble(dtConsolidate.Rows(0).Item("OPN_COPAYDED_CREDIT").ToString), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                        Else
                            htmlContent = htmlContent.Replace("[AmtClaimed]", FormatNumber(Convert.ToDouble(0), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                        End If
                        htmlContent = htmlContent.Replace("[Billother]", "Billed To Other Insurance :")
                        If dtConsolidate.Rows(0).Item("OPN_cREDIT").ToString <> "" Then
                            htmlContent = htmlContent.Replace("[BillOtherAmt]", FormatNumber(Convert.ToDouble(dtConsolidate.Rows(0).Item("OPN_cREDIT").ToString), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                        Else
                            htmlContent = htmlContent.Replace("[BillOtherAmt]", FormatNumber(Convert.ToDouble(0), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                        End If
                        htmlContent = htmlContent.Replace("[DeductAmt]", "0.00")
                        htmlContent = htmlContent.Replace("[CopaymentAmt]", "0.00")
                        htmlContent = htmlContent.Replace("[Deduct Amount]", "0.00")
                        htmlContent = htmlContent.Replace("[Co-Payment Amount]", "0.00")
                        htmlContent = htmlContent.Replace("[LessAdv]", "0.00")
                        htmlContent = htmlContent.Replace("[PatientPayable]", "0.00")
                    End If
                    ' The "TC" NetAmt is gross minus discounts and refunds, minus the header
                    ' OPN_cREDIT, plus the Taxcr and Cesscr sums. Gross 1000, discount 100, refund
                    ' 0, OPN_cREDIT 600, Taxcr 30 and Cesscr 0 give 330. Taxtotal and Cesstotal
                    ' show only the Taxch and Cessch sums.
                    htmlContent = htmlContent.Replace("[NetAmt]", FormatNumber(Convert.ToDouble((pctotal - pctotaldeduct - ResetTotAmt) - dtConsolidate.Rows(0).Item("OPN_cREDIT") + GTaxcr + pctotalcesscr), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                    htmlContent = htmlContent.Replace("[Taxtotal]", FormatNumber(GTaxch, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                    htmlContent = htmlContent.Replace("[Cesstotal]", FormatNumber(pctotalcessch, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                ElseIf flag = "OC" Then
                    If dtConsolidate.Rows(0).Item("OPN_cREDIT").ToString <> "" Then
                        htmlContent = htmlContent.Replace("[AmtClaimed]", FormatNumber(Convert.ToDouble(dtConsolidate.Rows(0).Item("OPN_cREDIT").ToString), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                    Else
                        htmlContent = htmlContent.Replace("[AmtClaimed]", FormatNumber(Convert.ToDouble(0), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                    End If
                    htmlContent = htmlContent.Replace("[Billother]", "Billed To Other Insurance :")
                    If dtConsolidate.Rows(0).Item("OPN_COPAYDED_CREDIT").ToString <> "" Then
                        htmlContent = htmlContent.Replace("[BillOtherAmt]", FormatNumber(Convert.ToDouble(dtConsolidate.Rows(0).Item("OPN_COPAYDED_CREDIT").ToString), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                    Else
                        htmlContent = htmlContent.Replace("[BillOtherAmt]", FormatNumber(Convert.ToDouble(0), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                    End If
                    htmlContent = htmlContent.Replace("[DeductAmt]", "0.00")
                    htmlContent = htmlContent.Replace("[CopaymentAmt]", "0.00")
                    htmlContent = htmlContent.Replace("[Deduct Amount]", "")
                    htmlContent = htmlContent.Replace("[Co-Payment Amount]", "")
                    ' When OPN_COPAYDED_CREDIT is above 0, NetAmt subtracts it and adds back the
                    ' Taxch and Cessch sums. Gross 1000, discount 100, refund 0,
                    ' OPN_COPAYDED_CREDIT 200, Taxch 20 and Cessch 0 give 720. Otherwise NetAmt is
                    ' gross minus discounts and refunds.
                    If dtConsolidate.Rows(0).Item("OPN_COPAYDED_CREDIT") > 0 Then
                        htmlContent = htmlContent.Replace("[NetAmt]", FormatNumber(Convert.ToDouble((pctotal - pctotaldeduct - ResetTotAmt) - dtConsolidate.Rows(0).Item("OPN_COPAYDED_CREDIT") + GTaxch + pctotalcessch), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                    Else
                        htmlContent = htmlContent.Replace("[NetAmt]", FormatNumber(pctotal - pctotaldeduct - ResetTotAmt, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                    End If
                    ' The "OC" tax and cess totals are the item sums less the header's
                    ' OPN_SALETAXCOPAYDED and Opn_Cesscopayded.
                    htmlContent = htmlContent.Replace("[Taxtotal]", FormatNumber(pctotaltax - dtConsolidate.Rows(0).Item("OPN_SALETAXCOPAYDED"), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                    htmlContent = htmlContent.Replace("[Cesstotal]", FormatNumber(pctotalcess - dtConsolidate.Rows(0).Item("Opn_Cesscopayded"), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                Else
                    htmlContent = htmlContent.Replace("[Billother]", "")
                    htmlContent = htmlContent.Replace("[BillOtherAmt]", "0.00")
                    htmlContent = htmlContent.Replace("[AmtClaimed]", FormatNumber(Convert.ToDouble(dtConsolidate.Rows(0).Item("OPN_cREDIT").ToString), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                    htmlContent = htmlContent.Replace("[DeductAmt]", FormatNumber(Convert.ToDouble(dtConsolidate.Rows(0).Item("RPN_DEDUCT").ToString), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                    htmlContent = htmlContent.Replace("[CopaymentAmt]", FormatNumber(Convert.ToDouble(dtConsolidate.Rows(0).Item("RPN_COPAYMENT").ToString), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                    htmlContent = htmlContent.Replace("[Deduct Amount]", "Deduct Amount")
                    htmlContent = htmlContent.Replace("[Co-Payment Amount]", "Co-Payment Amount")
                    htmlContent = htmlContent.Replace("[NetAmt]", FormatNumber(pctotalctraydc, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                    htmlContent = htmlContent.Replace("[Taxtotal]", FormatNumber(Convert.ToDouble(dtConsolidate.Rows(0).Item("TOTTAX").ToString), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                    htmlContent = htmlContent.Replace("[Cesstotal]", FormatNumber(Convert.ToDouble(dtConsolidate.Rows(0).Item("Totcess").ToString), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                End If
                ' For every flag, advance and patient payable come from the header row, unless the
                ' "TC" split branch has already replaced them.
                htmlContent = htmlContent.Replace("[LessAdv]", FormatNumber(Convert.ToDouble(dtConsolidate.Rows(0).Item("opn_advance").ToString), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                htmlContent = htmlContent.Replace("[PatientPayable]", FormatNumber(Convert.ToDouble(dtConsolidate.Rows(0).Item("RPN_PTPAYABLE").ToString), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))

                Dim PatientPayable_In_Words As String
                ' The amount in words uses the absolute value, so -250 and 250 read the same.
                ' Exactly 0 prints "NIL" without calling NumberToWords.
                patientpayableonwords = Math.Abs(Convert.ToDouble(dtConsolidate.Rows(0).Item("RPN_PTPAYABLE").ToString))
                PatientPayable_In_Words = ""
                If patientpayableonwords = 0 Then
                    PatientPayable_In_Words = "NIL"
                Else
                    PatientPayable_In_Words = gn.NumberToWords(CDec(patientpayableonwords), CInt(decimalCount), currencyName, coinNotation, "")
                End If
                htmlContent = htmlContent.Replace("[PatientPaywords]", PatientPayable_In_Words)
                ' The claimed amount in words follows OPN_COPAYDED_CREDIT under "TC" and
                ' OPN_CREDIT otherwise. It again uses the absolute value, with 0 shown as "NIL".
                If flag = "TC" Then
                    claimedamt = Math.Abs(Convert.ToDouble(dtConsolidate.Rows(0).Item("OPN_COPAYDED_CREDIT").ToString))
                Else
                    claimedamt = Math.Abs(Convert.ToDouble(dtConsolidate.Rows(0).Item("OPN_CREDIT").ToString))
                End If

                Dim ClaimedamtOnWords As String = ""
                If claimedamt = 0 Then
                    ClaimedamtOnWords = "NIL"
                Else
                    ClaimedamtOnWords = gn.NumberToWords(CDec(claimedamt), CInt(decimalCount), currencyName, coinNotation, "")
                End If

                htmlContent = htmlContent.Replace("[ClaimedAmtWords]", ClaimedamtOnWords)
                htmlContent = htmlContent.Replace("[Counter]", dtConsolidate.Rows(0).Item("CNC_DESC").ToString)
                htmlContent = htmlContent.Replace("[Username]", dtConsolidate.Rows(0).Item("USC_NAME").ToString)
                ' [InvioceDatetime] (spelled as in the template) gets the moment of printing, not
                ' the invoice date.
                htmlContent = htmlContent.Replace("[InvioceDatetime]", gn.GetLocalTime(DateTime.Now, "dd/MM/yyyy hh:mm:ss tt"))
                htmlContent = htmlContent.Replace("[Remarks]", dtConsolidate.Rows(0).Item("opc_desc").ToString)

                ' The payment split runs only when the template contains the PaymentSplit marker
                ' at a position above 0. A marker at the very start returns 0 and counts as absent
                ' here.
                If htmlContent.IndexOf("<!--[PaymentSplit]-->") > 0 Then
                    PaySplit = ""
                    dtpayslit = New DataTable
                    PaySplitTable = ""

                    ' Only the first row of the payment-mode result is read. Val turns blank or
                    ' non-numeric text into 0, so modes without a value count as zero.
                    dtpayslit = opBillBll.GetPaymentModewiseAmount(opcslno)
                    If dtpayslit.Rows.Count > 0 Then
                        ' The split table is considered when bank, credit and cheque together
                        ' exceed 0, or when there is a card amount. A cash-only payment leaves
                        ' PaySplitTable and PaySplit empty.
                        If (Val(dtpayslit.Rows(0).Item("Bank").ToString) + Val(dtpayslit.Rows(0).Item("credit").ToString) + Val(dtpayslit.Rows(0).Item("cheque").ToString) > 0 Or Val(dtpayslit.Rows(0).Item("card").ToString)) Then
                            ' And binds tighter than Or, so this reads as: cash above 0, or a
                            ' BP_code, or an OPC_HOSBKCCODE together with a card amount above 0.
                            If Val(dtpayslit.Rows(0).Item("cash").ToString) > 0 Or dtpayslit.Rows(0).Item("BP_code").ToString <> "" Or dtpayslit.Rows(0).Item("OPC_HOSBKCCODE").ToString <> "" And Val(dtpayslit.Rows(0).Item("card").ToString) > 0 Then
                                PaySplitTable = "<table id='tblpayslitup' cellspacing='0' cellpadding='2'>"

                                ' Each mode adds a table row and appends its label to PaySplit,
                                ' with commas between labels. Cash plus a bank payment prints as
                                ' "Cash," followed by the bank label.
                                If Val(dtpayslit.Rows(0).Item("cash").ToString) > 0 Then
                                    PaySplitTable = PaySplitTable + "<tr>"
                                    PaySplitTable = PaySplitTable + "<td>Cash</td>"
                                    PaySplitTable = PaySplitTable + "<td>" & FormatNumber(Val(dtpayslit.Rows(0).Item("cash").ToString), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>"

                                    PaySplitTable = PaySplitTable + "</tr>"
                                    PaySplit = PaySplit + "Cash"
                                End If
                                ' The bank row sums bank, credit and cheque under one label:
                                ' BKC_DESC, or BPC_PAYTYPES when BKC_DESC is empty. Bank 100 and
                                ' cheque 50 print as a single line of 150.
                                If dtpayslit.Rows(0).Item("BP_code").ToString <> "" AndAlso Val(dtpayslit.Rows(0).Item("Bank").ToString) + Val(dtpayslit.Rows(0).Item("credit").ToString) + Val(dtpayslit.Rows(0).Item("cheque").ToString) > 0 Then


                                    PaySplitTable = PaySplitTable + "<tr>"
                                    PaySplitTable = PaySplitTable + "<td>" & IIf(dtpayslit.Rows(0).Item("BKC_DESC").ToString = "", dtpayslit.Rows(0).Item("BPC_PAYTYPES").ToString, dtpayslit.Rows(0).Item("BKC_DESC").ToString) & "</td>"
                                    PaySplitTable = PaySplitTable + "<td>" & FormatNumber(Val(dtpayslit.Rows(0).Item("Bank").ToString) + Val(dtpayslit.Rows(0).Item("credit").ToString) + Val(dtpayslit.Rows(0).Item("cheque").ToString), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>"
                                    PaySplitTable = PaySplitTable + "</tr>"

                                    If PaySplit <> "" Then
                                        PaySplit = PaySplit + ","
                                    End If
                                    PaySplit = PaySplit & IIf(dtpayslit.Rows(0).Item("BKC_DESC").ToString = "", dtpayslit.Rows(0).Item("BPC_PAYTYPES").ToString, dtpayslit.Rows(0).Item("BKC_DESC").ToString)
                                End If

                                ' Card payments get their own row labelled with BPC_PAYTYPES. It
                                ' appears only when OPC_HOSBKCCODE is set and the card amount is
                                ' above 0.
                                If dtpayslit.Rows(0).Item("OPC_HOSBKCCODE").ToString <> "" And Val(dtpayslit.Rows(0).Item("card").ToString) > 0 Then
                                    PaySplitTable = PaySplitTable + "<tr>"
                                    PaySplitTable = PaySplitTable + "<td>" & dtpayslit.Rows(0).Item("BPC_PAYTYPES").ToString & "</td>"
                                    PaySplitTable = PaySplitTable + "<td>" & FormatNumber(Val(dtpayslit.Rows(0).Item("card").ToString), CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>"
                                    PaySplitTable = PaySplitTable + "</tr>"
                                    If PaySplit <> "" Then
                                        PaySplit = PaySplit + ","
                                    End If
                                    PaySplit = PaySplit + dtpayslit.Rows(0).Item("BPC_PAYTYPES").ToString
                                End If


                                PaySplitTable = PaySplitTable + "</table>"
                            End If


                        End If
                        ' These replacements run whenever the payment-mode result has a row. When
                        ' the inner tests fail, the placeholders are cleared with empty strings.
                        htmlContent = htmlContent.Replace("[PaySplitTable]", PaySplitTable)
                        htmlContent = htmlContent.Replace("[PaySplit]", PaySplit)
                    Else
                        htmlContent = htmlContent.Replace("[PaySplitTable]", "")
                        htmlContent = htmlContent.Replace("[PaySplit]", "")
                    End If
                Else
                    htmlContent = htmlContent.Replace("[PaySplitTable]", "")
                    htmlContent = htmlContent.Replace("[PaySplit]", "")
                End If
                ' The filled HTML goes to the PDF generator. The bytes are sent inline under a
                ' name built from RES_ and the current time to the second, so the browser displays
                ' the file instead of downloading it.
                Dim generator As New PDFGenerator()
                generator.SourceHtmlString = htmlContent
                Dim strFileName As String
                strFileName = "RES_" & DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf"
                Response.ContentType = "application/pdf"
                Response.AddHeader("content-disposition", "inline;filename=" & strFileName)
                Response.BinaryWrite(generator.GeneratePdfDocument(True))

                ' ErrorString is checked only after the bytes have been written. A non-empty value
                ' logs the error and the whole HTML for diagnosis, but the response itself is not
                ' changed.
                If generator.ErrorString <> "" Then
                    gn.AddToLogFile("PrintConsolidateBill ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod.Name & ", Exception Name: " & generator.ErrorString, Nothing, "", "")
                    gn.AddToLogFile("PrintConsolidateBill ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod.Name & ", Html Content: " & htmlContent, Nothing, "", "")
                End If

                generator.DebugMode = False

                ' The print is recorded only after the response is written. An exception anywhere
                ' earlier jumps to the Catch, so a failed print never reaches UpdateBillForPrint.
                opBillBll.UpdateBillForPrint(opcslno, "D")
            Else
                ' With no header row nothing is rendered, and the DivNoContent element is made
                ' visible instead.
                DivNoContent.Visible = True
            End If

        Catch ex As Exception
            ' The exception is logged with the method name and the request URL and then swallowed.
            ' The caller continues, and the response holds whatever was written before the
            ' failure.
            gn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
End Class
