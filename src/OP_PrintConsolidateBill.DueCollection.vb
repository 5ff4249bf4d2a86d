' Turns a due-collection record into a PDF receipt and writes it directly to the HTTP response.
' PrintDueCollectionDetails reads an HTML template from the site's Html folder and passes it to
' GenFunction.HospitalInformation. It then fills the bracketed placeholders with header fields
' from GetConsolidatedPrintPatient and inserts a table built from the rows of
' GetDueCollectionDetailsForPrint, ending in a totals row. Amounts are formatted with the
' decimalCount field. Exceptions are logged and not rethrown.
Imports CMSDataAccessLayer
Imports System.IO
Imports System.Text
Imports Cylaza.Mediware.PdfGenerator
Imports System.Web
Imports System.Web.UI
Imports System.Drawing
Imports System.Reflection
Imports Cylaza.Mediware.CAS.Domain

Partial Public Class OP_PrintConsolidateBill
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Sets the number of digits after the decimal point in every amount cell; FormatNumber
    ''' receives it after CInt converts it.
    ''' </summary>
    Dim decimalCount As Decimal
    Protected WithEvents spTitle As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    ''' <summary>
    ''' Output appears only if both lookups for opcSlno return rows. Session("HoCode") must be set,
    ''' or ToString on Nothing throws and the Catch block only logs it.
    ''' </summary>
    Private Sub PrintDueCollectionDetails(ByVal opcSlno As String)
        Dim DetailsData As New DataTable
        Dim dtcurrency As DataTable
        Dim StrBillData As String = ""
        Dim ObjGenFun As GenFunction
        Dim StrHeader As StringBuilder
        Dim dbBillamt As Double
        Dim dbDueamt As Double
        ObjGenFun = New GenFunction
        Dim ObjOPBillBLL As New OPBillBLL
        StrHeader = New StringBuilder()
        Dim fin As StreamReader
        Dim CoinNotation As String
        Dim CurrName As String = ""
        CoinNotation = ""
        StrHeader.Append("")
        Dim tBillAmt As Double = 0.0
        Dim tDueAmt As Double = 0.0
        Dim dbPaidamt As Double = 0.0
        Dim tPaidAmt As Double = 0.0


        Try
            ' This clears the span's initial "Print Preview" text.
            Me.spTitle.InnerText = ""
            '  code for set patient details dynamically by retrieving from html file'
            Dim strhtmlstring As String = Server.MapPath("~") & "\Html\"
            Dim fileinfo As New FileInfo(strhtmlstring & "DueCollectionDetails.html")
            fin = fileinfo.OpenText()
            StrBillData = Server.HtmlDecode(fin.ReadToEnd())
            fin.Close()
            ObjGenFun.HospitalInformation(StrBillData, "")
            DetailsData = ObjOPBillBLL.GetConsolidatedPrintPatient(opcSlno, "")
            dtcurrency = ObjOPBillBLL.GetCurrencyAsDt
            If dtcurrency.Rows.Count > 0 Then
                ' Concatenating with "" turns a DBNull cell into an empty string instead of
                ' throwing.
                CurrName = dtcurrency.Rows(0)("CURRANCY") & ""
                CoinNotation = dtcurrency.Rows(0)("COINNOTATION") & ""
            End If

            ' Without a header row nothing is written to the response, and the page renders as
            ' usual.
            If DetailsData.Rows.Count > 0 Then
                StrBillData = StrBillData.Replace("[PatientNo]", DetailsData.Rows(0)("PT_NO").ToString)
                StrBillData = StrBillData.Replace("[InvoiceNo]", DetailsData.Rows(0)("OP_NO").ToString)
                StrBillData = StrBillData.Replace("[PatientName]", DetailsData.Rows(0)("PTC_NAME").ToString)
                ' The date cell becomes a string, is converted back with CDate, and is then
                ' written as dd/MM/yyyy.
                StrBillData = StrBillData.Replace("[InvoiceDate]", ObjGenFun.GetDateString(CDate(DetailsData.Rows(0)("opd_date").ToString), "dd/MM/yyyy"))
                StrBillData = StrBillData.Replace("[Counter]", DetailsData.Rows(0)("CNC_DESC").ToString)
                StrBillData = StrBillData.Replace("[Username]", DetailsData.Rows(0)("USC_NAME").ToString)
                StrBillData = StrBillData.Replace("[Mh_Code]", Session("HoCode").ToString)
                DetailsData = Nothing
                DetailsData = ObjOPBillBLL.GetDueCollectionDetailsForPrint(opcSlno)
                If DetailsData.Rows.Count > 0 Then
                    Dim strModule As String
                    StrHeader.AppendLine("<table id='tblproList' cellspacing='0' cellpadding='3' style='repeat-header:yes;width:100%;'>")
                    StrHeader.AppendLine("<thead>")
                    StrHeader.AppendLine("<tr style='background-color :rgb(252, 252, 252);height:30px;border-style:solid;' >")
                    StrHeader.AppendLine("<th style='padding-top: 1px; padding-bottom: 2px;text-align:Center;'>Sl#</th>")
                    StrHeader.AppendLine("<th style='padding-top: 1px; padding-bottom: 2px;text-align:left;'>Module</th>")
                    StrHeader.AppendLine("<th style='padding-top: 1px; padding-bottom: 2px;text-align:left'>Bill No</th>")
                    StrHeader.AppendLine("<th style='padding-top: 1px; padding-bottom: 2px;text-align:left'>Bill Date</th>")
                    StrHeader.AppendLine("<th style='padding-top: 1px; padding-bottom: 2px;text-align:right'>Bill Amount</th>")
                    StrHeader.AppendLine("<th style='padding-top: 1px; padding-bottom: 2px;text-align:right'>Due Amount</th>")
                    StrHeader.AppendLine("<th style='padding-top: 1px; padding-bottom: 2px;text-align:right'>Settled Amount</th>")
                    StrHeader.AppendLine("</tr>")
                    StrHeader.AppendLine("</thead>")
                    StrHeader.AppendLine("<tbody>")
                    For it As Integer = 0 To DetailsData.Rows.Count - 1
                        ' Each amount goes from string to Decimal to Double. An empty or DBNull
                        ' cell makes Convert.ToDecimal throw, which abandons the whole receipt.
                        dbBillamt = Convert.ToDouble(Convert.ToDecimal(DetailsData.Rows(it)("Dbn_Billamt").ToString))
                        dbDueamt = Convert.ToDouble(Convert.ToDecimal(DetailsData.Rows(it)("Dbn_Dueamt").ToString))
                        dbPaidamt = Convert.ToDouble(Convert.ToDecimal(DetailsData.Rows(it)("Dbn_Collamt").ToString))

                        ' The running totals parse the cells again. For rows 100/40/60 and
                        ' 50/50/0, the totals come to 150/90/60.
                        tBillAmt = tBillAmt + Convert.ToDouble(Convert.ToDecimal(DetailsData.Rows(it)("Dbn_Billamt").ToString))
                        tDueAmt = tDueAmt + Convert.ToDouble(Convert.ToDecimal(DetailsData.Rows(it)("Dbn_Dueamt").ToString))
                        tPaidAmt = tPaidAmt + Convert.ToDouble(Convert.ToDecimal(DetailsData.Rows(it)("Dbn_Collamt").ToString))
                        strModule = DetailsData.Rows(it)("Dbc_Module").ToString
                        StrHeader.AppendLine("<tr>")
                        ' Serial numbers start at 1 because the row index is 0-based.
                        StrHeader.AppendLine("<td style='text-align:Center'>" & it + 1 & "</td>")
                        StrHeader.AppendLine("<td>" & strModule & "</td>")
                        StrHeader.AppendLine("<td>" & DetailsData.Rows(it)("Dbc_Billno").ToString & "</td>")
                        StrHeader.AppendLine("<td>" & ObjGenFun.GetDateString(CDate(DetailsData.Rows(it)("Dbd_Billdate").ToString), "dd/MM/yyyy") & "</td>")
                        ' Group digits are set to TriState.False, so no thousands separator
                        ' appears: 1234.5 with two digits prints as 1234.50.
                        StrHeader.AppendLine("<td style='text-align:right'>" & FormatNumber(dbBillamt, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                        StrHeader.AppendLine("<td style='text-align:right'>" & FormatNumber(dbDueamt, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                        StrHeader.AppendLine("<td style='text-align:right'>" & FormatNumber(dbPaidamt, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                        StrHeader.AppendLine("</tr>")

                        ' The totals row and the closing table tags are added only on the last
                        ' pass. The loop runs only when there are rows, so the table is always
                        ' closed.
                        If it = DetailsData.Rows.Count - 1 Then
                            StrHeader.AppendLine("<tr>")
                            StrHeader.AppendLine("<td></td>")
                            StrHeader.AppendLine("<td></td>")
                            StrHeader.AppendLine("<td>Total</td>")
                            StrHeader.AppendLine("<td></td>")
                            StrHeader.AppendLine("<td style='text-align:right'>" & FormatNumber(tBillAmt, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                            StrHeader.AppendLine("<td style='text-align:right'>" & FormatNumber(tDueAmt, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                            StrHeader.AppendLine("<td style='text-align:right'>" & FormatNumber(tPaidAmt, CInt(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                            StrHeader.AppendLine("</tr>")
                            StrHeader.AppendLine(" </tbody></table>")
                        End If

                    Next
                    StrBillData = StrBillData.Replace("[InvoiceDetails]", StrHeader.ToString())
                    ' The placeholder is replaced with the print time in 12-hour form with AM/PM,
                    ' spelled exactly as the template uses it.
                    StrBillData = StrBillData.Replace("[InvioceDatetime]", ObjGenFun.GetDateString(DateTime.Now, "dd/MM/yyyy hh:mm:ss tt"))

                    Dim mypdfgenerator As New PDFGenerator()
                    mypdfgenerator.SourceHtmlString = StrBillData
                    ' The file name has one-second resolution, so two prints in the same second
                    ' get the same name.
                    Dim Filename As String = "RES_" & System.DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf"
                    Response.ContentType = "application/pdf"
                    ' An inline disposition asks the browser to show the PDF rather than download
                    ' it.
                    Response.AddHeader("content-disposition", "inline;filename=" & Filename)
                    Response.BinaryWrite(mypdfgenerator.GeneratePdfDocument(True))

                    ' The error string is checked after the bytes are already written. A failure
                    ' is logged together with the full HTML so the input can be reproduced.
                    If mypdfgenerator.ErrorString <> "" Then
                        ObjGenFun.AddToLogFile("PrintConsolidateBill ; Method Name : " & MethodBase.GetCurrentMethod.Name & ", Exception Name: " + mypdfgenerator.ErrorString, Nothing, "", "")
                        ObjGenFun.AddToLogFile("PrintConsolidateBill ; Method Name : " & MethodBase.GetCurrentMethod.Name & ", Html Content: " & StrBillData, Nothing, "", "")
                    End If
                    mypdfgenerator.DebugMode = False
                End If
            End If
        Catch excp As Exception

            ' The exception is logged with the raw request URL and swallowed, so the caller cannot
            ' tell whether a PDF was produced.
            ObjGenFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod.Name & " , Exception: " + excp.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + "", excp, "", "")
        End Try

    End Sub
End Class
