Imports System.IO
Imports System.Linq
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class OP_PrintConsolidateBill
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents hfopcslno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btPrint As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents PrintAreaDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Loads the hospital's decimal setting, checks the signature on API calls and sets up the
    ''' session, then on first load runs the one print routine chosen by the Type query value.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        Dim objGeneralFunc As New GenFunction
        Try
            Dim hospitaldto As New HospitalDto
            Dim hospitalBLL As New HospitalBLL
            Dim Criteria As New Criteria
            ' Takes the first hospital record the empty Criteria returns. decimalCount is set
            ' here, before the IsPostBack test, so it is refreshed on postbacks too.
            hospitaldto = hospitalBLL.Retrieve(Criteria)(0)
            decimalCount = hospitaldto.HospitalDecimal
            ' Only the first request prints anything; a postback stops after the decimal lookup.
            If Not IsPostBack Then


                ' The no-content panel starts hidden on every first load, before any print routine
                ' runs.
                DivNoContent.Visible = False

                ' The signature check applies only when API=Y; other requests go straight to the
                ' print dispatch.
                If Request("API") = "Y" Then
                    ' The signature covers the hospital and every document number a print reads.
                    If objGeneralFunc.GetHMACSHA256(Request("HoCode") & "|" & Request("opcslno") & "|" & Request("rocslno") & "|" & Request("vscslno"), "API_SESSION_HMAC_KEY", True) = Request("Session").ToString Then
                        Dim objportaluserBLL As New PortalUserBLL
                        ' The hospital's portal settings supply the user name and default portal
                        ' user code, which are stored in the session so the print that follows
                        ' runs under that hospital's portal user.
                        Dim dtPortalresult As DataTable = objportaluserBLL.GetPortalSettings(Request("HoCode"))
                        If Not IsNothing(dtPortalresult) AndAlso dtPortalresult.Rows.Count > 0 Then
                            Session("HoCode") = Request("HoCode")
                            Session("UserName") = dtPortalresult.Rows(0)("USC_NAME") & ""
                            Session("UserCode") = dtPortalresult.Rows(0)("PSC_DEFPORTALUSCODE") & ""
                        Else
                            ' With no portal user configured for the hospital, the request ends
                            ' here with a log entry and no response text.
                            objGeneralFunc.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name & ", InvoiceSummaryAPI: Portal User is not configured in portal settings", Nothing, "", "")
                            Return
                        End If
                    Else
                        ' A signature mismatch writes a plain message and returns before any print
                        ' routine runs.
                        Response.Write("Authentication failed")
                        objGeneralFunc.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name & ", InvoiceSummaryAPI: Authentication failed. Invalid Session ", Nothing, "", "")
                        Return
                    End If

                End If

                ' Each Type reads its own number: opcslno for the invoice and due-collection
                ' prints, rocslno for refunds, vscslno for the approximate invoice. For example,
                ' Type=OP_ConsolidatedRefund with rocslno and flag calls PrintConsolidatedRefund.
                ' A Type that matches no case prints nothing.
                Select Case Request("Type")
                    Case Is = "InvoiceDetail"
                        PrintConsolidateBillDetail(Request("opcslno"), Request("flag"))

                    Case Is = "InvoiceSummary"
                        PrintSummaryInvoice(Request("opcslno"), "")

                    Case Is = "RecieptInvoice"
                        PrintRecieptInvoice(Request("opcslno"), "")

                    Case Is = "OP_ConsolidatedRefund"
                        PrintConsolidatedRefund(Request("rocslno"), Request("flag"))
                    Case Is = "OP_ConsolidatedRefundSummary"
                        PrintConsolidatedRefundSummary(Request("rocslno"))
                    Case Is = "DueCollection"
                        PrintDueCollectionDetails(Request("opcslno"))
                    Case Is = "ApproximateInvoiceDetail"
                        PrintApproximateConsolidateBillDetail(Request("vscslno"), Request("flag"), Request("ptno"), Request("DoCode"))

                End Select


            End If


        Catch ex As Exception
            ' Any failure in the lookup, the signature check or a print is logged with the raw
            ' URL, and the page still renders.
            objGeneralFunc.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message &
                                        " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
