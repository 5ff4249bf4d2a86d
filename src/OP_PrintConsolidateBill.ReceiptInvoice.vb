' Builds a consolidated outpatient receipt as a PDF and streams it inline to the browser. It loads
' an HTML template, fills in hospital and patient placeholders, and turns each bill's non-zero
' cash, cheque and card amounts into rows of an intermediate table. That table is rendered through
' the template's [RecieptDetails] print-table layout. The payable total, the total in words,
' counter, user and print time are substituted before the PDF generator renders the finished HTML.
' Afterwards, whether or not an exception occurred, client script clicks the print image and
' closes the parent dialog.
Imports System.IO
Imports System.Data
Imports System.Text

Partial Class OP_PrintConsolidateBill
    Inherits System.Web.UI.Page

#Region "Variables"
    ''' <summary>
    ''' Made visible when the consolidated patient query returns no rows; in that case no PDF is
    ''' produced.
    ''' </summary>
    Protected WithEvents DivNoContent As System.Web.UI.HtmlControls.HtmlGenericControl
#End Region

#Region "Methods"

#Region "PrintRecieptInvoice"
    ''' <summary>
    ''' opcslno keys both the patient-detail query and the bill-master query; flag is not read in
    ''' this body.
    ''' </summary>
    Private Sub PrintRecieptInvoice(ByVal opcslno As String, Optional ByVal flag As String = "")

        Dim dtDetail As New DataTable
        Dim dt As DataTable
        Dim FileStr As String = ""
        Dim _GenFunction As GenFunction
        Dim sw As StringBuilder
        _GenFunction = New GenFunction
        ' Stays 0 when there are no bill-master rows, so the printed amount is zero and the words
        ' placeholder becomes blank.
        Dim TotalBalanceAmount As Double
        Dim RowCount As Integer = 0
        Dim _OPBillBLL As New Cylaza.Mediware.CAS.Domain.OPBillBLL
        sw = New StringBuilder
        TotalBalanceAmount = 0
        Dim objsw As StreamReader
        Dim _PrintTable As PrintTable
        Dim _PrintTableList As PrintTableList
        Dim CoinNotation As String
        Dim currencySymbol As String = ""
        CoinNotation = ""
        sw.Append("")
        _PrintTableList = New PrintTableList
        _PrintTable = New PrintTable
        Dim i As Integer
        Try
            'Page Setup
            spTitle.InnerText = ""
            ' The template path is relative to the application root. Decoding turns HTML-encoded
            ' characters back into literal text before the placeholder replacements run. A missing
            ' file throws, which the outer handler logs.
            Dim DirPath As String = Server.MapPath("~") & "\Html\"
            Dim FileInfo As New System.IO.FileInfo(DirPath & "OPRecieptPrint.html")
            objsw = FileInfo.OpenText()
            FileStr = Server.HtmlDecode(objsw.ReadToEnd())
            objsw.Close()
            '================ Common template added for hospital info.
            _GenFunction.HospitalInformation(FileStr, "")

            dtDetail = _OPBillBLL.GetConsolidatedPrintPatient(opcslno, "")
            ' Only the first row is read. Both values feed the number-to-words conversion and stay
            ' empty strings when the table is empty.
            dt = _OPBillBLL.GetCurrencyAsDt()
            If dt.Rows.Count > 0 Then
                currencySymbol = dt.Rows(0)("CURRANCY") & ""
                CoinNotation = dt.Rows(0)("COINNOTATION") & ""
            End If
            If dtDetail.Rows.Count > 0 Then
                ' Requires Session("HoCode") to be set; otherwise ToString throws and the outer
                ' handler logs it without producing a PDF.
                FileStr = FileStr.Replace("[Mh_Code]", Session("HoCode").ToString())
                FileStr = FileStr.Replace("[PatientNo]", dtDetail.Rows(0)("PT_NO").ToString())
                FileStr = FileStr.Replace("[PatientName]", dtDetail.Rows(0)("PTC_NAME").ToString())
                FileStr = FileStr.Replace("[Age/Sex]", dtDetail.Rows(0)("Age").ToString())
                If dtDetail.Rows(0)("ptc_loadd1").ToString <> "" Or dtDetail.Rows(0)("PTC_LOADD2").ToString <> "" Then
                    FileStr = FileStr.Replace("[Address]", dtDetail.Rows(0)("PTC_LOADD1").ToString & "," & dtDetail.Rows(0)("PTC_LOADD2").ToString)
                Else
                    FileStr = FileStr.Replace("[Address]", dtDetail.Rows(0)("PTC_LOADD1").ToString)
                End If
                hdncurrency.Value = dtDetail.Rows(0)("CURRANCY").ToString()
                ' The date goes through a string and CDate, so the stored value must parse in the
                ' current culture; it is printed as dd/MM/yyyy.
                FileStr = FileStr.Replace("[BillDate]", _GenFunction.GetDateString(CDate(dtDetail.Rows(0)("opd_date").ToString()), "dd/MM/yyyy"))
                FileStr = FileStr.Replace("[NationalID]", dtDetail.Rows(0)("NATIONALID").ToString())
                Dim dtBillMast As DataTable = _OPBillBLL.GetConsoleBillMast(opcslno)
                ' The print-table definitions, such as styles, field order and visibility, are
                ' parsed from the partly filled template.
                _PrintTableList = _GenFunction.GetPrintTable(FileStr)
                If dtBillMast.Rows.Count > 0 Then
                    _PrintTable = _PrintTableList.GetPrintTable("[RecieptDetails]")
                    ' Flattens each bill into one row per payment mode, with every column held as
                    ' a string.
                    Dim dtCashDetails As New DataTable
                    dtCashDetails.Columns.Add("PaymentMode", GetType(System.String))
                    dtCashDetails.Columns.Add("CreditChqNo", GetType(System.String))
                    dtCashDetails.Columns.Add("ExpDate", GetType(System.String))
                    dtCashDetails.Columns.Add("Amount", GetType(System.String))
                    dtCashDetails.Columns.Add("BillNo", GetType(System.String))
                    For i = 0 To dtBillMast.Rows.Count - 1
                        ' A mode is kept only when its amount text is non-blank and not exactly
                        ' "0". For example, cash 500, card 0 and cheque 200 with an expiry date
                        ' give two rows, Cash 500 and Cheque 200, both carrying that bill's OP_NO.
                        If dtBillMast.Rows(i)("OPN_CASH").ToString().Trim.Length > 0 And dtBillMast.Rows(i)("OPN_CASH").ToString() <> "0" Then
                            dtCashDetails.Rows.Add("Cash", "", "", dtBillMast.Rows(i)("OPN_CASH").ToString(), dtBillMast.Rows(i)("OP_NO").ToString())
                        End If
                        ' A cheque also needs a non-null expiry date; a cheque amount without one
                        ' is left out of the receipt.
                        If dtBillMast.Rows(i)("OPN_CHEQUE").ToString().Trim.Length > 0 And dtBillMast.Rows(i)("OPN_CHEQUE").ToString() <> "0" And Not IsDBNull(dtBillMast.Rows(i)("OPD_EXPDATE")) Then
                            dtCashDetails.Rows.Add("Cheque", dtBillMast.Rows(i)("OPC_CHQNO").ToString(), _GenFunction.GetDateString(CDate(dtBillMast.Rows(i)("OPD_EXPDATE")), "dd/MM/yyyy"), dtBillMast.Rows(i)("OPN_CHEQUE").ToString(), dtBillMast.Rows(i)("OP_NO").ToString())
                        End If
                        If dtBillMast.Rows(i)("OPN_CARD").ToString().Trim.Length > 0 And dtBillMast.Rows(i)("OPN_CARD").ToString() <> "0" Then
                            dtCashDetails.Rows.Add("Credit Card", dtBillMast.Rows(i)("OPC_CARDNO").ToString(), "", dtBillMast.Rows(i)("OPN_CARD").ToString(), dtBillMast.Rows(i)("OP_NO").ToString())
                        End If
                    Next
                    ' The total comes from the patient's payable field on the first detail row and
                    ' is not summed from the payment rows above.
                    TotalBalanceAmount = Convert.ToDouble(Convert.ToDecimal(dtDetail.Rows(0)("RPN_PTPAYABLE").ToString()))
                    ' Header cells follow the template's field order and include only visible
                    ' fields.
                    sw.AppendLine("<table id='tblproList'  cellspacing='0' cellpadding='2' style='" & _PrintTable.TableStyle & "'>")
                    sw.AppendLine("<thead>")
                    sw.AppendLine("      <tr style='" & _PrintTable.HeaderRowStyle & "' >")
                    For Each _PrintField As PrintField In _PrintTable.Fields
                        If _PrintField.Visible = True Then
                            sw.AppendLine("        <th style='" & _PrintField.HeaderStyle & _PrintTable.HeaderDefaultCellStyle & "'>" & _PrintField.Title & "</th>")
                        End If
                    Next
                    sw.AppendLine("      </tr>")
                    sw.AppendLine("     </thead>")
                    sw.AppendLine("     <tbody >")
                    For RowCount = 0 To dtCashDetails.Rows.Count - 1
                        sw.AppendLine("      <tr style='" & _PrintTable.ItemRowStyle & "' >")
                        For Each _PrintField As PrintField In _PrintTable.Fields
                            If _PrintField.Visible = True Then
                                ' Serial numbers are 1-based: the first payment row prints 1.
                                Dim AddSerialNo As Integer = RowCount + 1
                                ' Cells are matched by field id, so a visible field with an id not
                                ' listed here gets no cell in the body row.
                                Select Case _PrintField.Id
                                    Case "Sl#"
                                        sw.AppendLine("        <th style='" & _PrintField.ItemStyle & _PrintTable.ItemDefaultCellStyle & "'>" & AddSerialNo & "</th>")
                                    Case "Bill#"
                                        sw.AppendLine("        <th style='" & _PrintField.ItemStyle & _PrintTable.ItemDefaultCellStyle & "'>" & dtCashDetails.Rows(RowCount)("BillNo").ToString() & "</th>")
                                    Case "PaymentMode"
                                        sw.AppendLine("        <th style='" & _PrintField.ItemStyle & _PrintTable.ItemDefaultCellStyle & "'>" & dtCashDetails.Rows(RowCount)("PaymentMode").ToString() & "</th>")
                                    Case "CreditNo"
                                        sw.AppendLine("        <th style='" & _PrintField.ItemStyle & _PrintTable.ItemDefaultCellStyle & "'>" & dtCashDetails.Rows(RowCount)("CreditChqNo").ToString() & "</th>")
                                    Case "ExpDate"
                                        sw.AppendLine("        <th style='" & _PrintField.ItemStyle & _PrintTable.ItemDefaultCellStyle & "'>" & dtCashDetails.Rows(RowCount)("ExpDate") & "</th>")
                                    Case "Amount"
                                        ' Uses the page's decimalCount for decimals and
                                        ' TriState.False for digit grouping, so 1234.5 with two
                                        ' decimals prints as "1234.50".
                                        sw.AppendLine("        <th style='" & _PrintField.ItemStyle & _PrintTable.ItemDefaultCellStyle & "'>" & FormatNumber(Convert.ToDouble(dtCashDetails.Rows(RowCount)("Amount").ToString()), Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False) & "</th>")
                                End Select
                            End If
                        Next
                        sw.AppendLine("      </tr>")
                    Next

                    sw.AppendLine("     </tbody ></table>")
                End If
                FileStr = FileStr.Replace("[Name]", dtDetail.Rows(0)("PTC_NAME").ToString())
                FileStr = FileStr.Replace("[Amount]", FormatNumber(TotalBalanceAmount, Convert.ToInt32(decimalCount), TriState.UseDefault, TriState.UseDefault, TriState.False))
                ' When there were no bill-master rows, sw is empty and the placeholder is simply
                ' removed.
                FileStr = FileStr.Replace("[RecieptDetails]", sw.ToString())
                Dim NumbertoWords As String = ""
                ' A zero total prints two spaces instead of words.
                If TotalBalanceAmount = 0 Then
                    NumbertoWords = "  "
                Else
                    NumbertoWords = _GenFunction.NumberToWords(CDec(TotalBalanceAmount), Convert.ToInt32(decimalCount), currencySymbol, CoinNotation, "")
                End If
                FileStr = FileStr.Replace("[Amountwrds]", NumbertoWords)
                FileStr = FileStr.Replace("[Counter]", dtDetail.Rows(0)("CNC_DESC").ToString())
                FileStr = FileStr.Replace("[Username]", dtDetail.Rows(0)("USC_NAME").ToString())
                FileStr = FileStr.Replace("[Remarks]", dtDetail.Rows(0)("opc_desc").ToString())
                ' The print time is converted through GenFunction's local-time helper and uses a
                ' 12-hour clock with AM/PM.
                FileStr = FileStr.Replace("[InvioceDatetime]", _GenFunction.GetLocalTime(Date.Now, "dd/MM/yyyy hh:mm:ss tt"))

                Dim _PdfGenerator As New Cylaza.Mediware.PdfGenerator.PDFGenerator
                _PdfGenerator.SourceHtmlString = FileStr
                ' The file name carries a timestamp down to the second; the inline disposition
                ' lets the browser display the PDF rather than download it.
                Dim fileName As String = "RES_" & Date.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf"
                Response.ContentType = "application/pdf"
                Response.AddHeader("content-disposition", "inline;filename=" & fileName)
                ' The generated bytes are written before ErrorString is checked. On error, both
                ' the message and the full HTML are logged so that the failing template content
                ' can be inspected.
                Response.BinaryWrite(_PdfGenerator.GeneratePdfDocument(True))
                If _PdfGenerator.ErrorString <> "" Then
                    _GenFunction.AddToLogFile("PrintConsolidateBill ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & _PdfGenerator.ErrorString, Nothing, "", "")
                    _GenFunction.AddToLogFile("PrintConsolidateBill ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Html Content: " & FileStr, Nothing, "", "")
                End If
                _PdfGenerator.DebugMode = False
            Else
                DivNoContent.Visible = True
            End If

        Catch ex As Exception
            ' Exceptions are logged with the request's raw URL and are not rethrown, so the script
            ' registration below still runs.
            _GenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
        ' Registered on both the success and the failure path, so the parent dialog is always
        ' asked to close.
        _GenFunction.RunScript(Me, "$('#imgPrint').click();", True)
        _GenFunction.RunScript(Me, "window.parent.$('#CallingPageDiv1').dialog('close');", True)
    End Sub

#End Region

#End Region
End Class
