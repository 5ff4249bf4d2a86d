Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    Public Class HospitalBLL
        Public Function Retrieve(ByVal criteria As Criteria) As List(Of HospitalDto)
            Dim hospitals As New List(Of HospitalDto)
            For Each row As DataRow In DataAccess.GetDataTable("SELECT mh_code, mhc_name, mhc_address, mhn_decimal FROM hospital ORDER BY mh_code").Rows
                hospitals.Add(New HospitalDto With {.HospitalCode = row("mh_code"), .HospitalName = row("mhc_name"), .HospitalAddress = row("mhc_address"), .HospitalDecimal = row("mhn_decimal")})
            Next
            Return hospitals
        End Function
    End Class

    Public Class PortalUserBLL
        ''' <summary>
        ''' The hospital's default portal user (USC_NAME, PSC_DEFPORTALUSCODE); no row when the
        ''' hospital has no portal settings.
        ''' </summary>
        Public Function GetPortalSettings(ByVal hoCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT u.usc_name, p.psc_defportaluscode FROM portalsettings p JOIN users u ON u.usc_code = p.psc_defportaluscode WHERE p.mh_code = @hocode", "hocode", hoCode)
        End Function
    End Class

    Public Class RegistrationBLL
        ''' <summary>
        ''' The menu rights of the signed-in user.
        ''' </summary>
        Public Function Getauthright() As DataTable
            Return DataAccess.GetDataTable("SELECT cmenu_uniqueid FROM usermenu WHERE usc_code = @user", "user", HttpContext.Current.Session("UserCode"))
        End Function
    End Class

    Public Class MenuBLL
        ''' <summary>
        ''' The menu rights (CMENU_UNIQUEID) of a user.
        ''' </summary>
        Public Function GetUserMenuData(ByVal hoCode As Object, ByVal userCode As Object, ByVal userName As Object, ByVal moduleName As String, ByVal menuType As String, ByVal menuId As String) As DataTable
            Return DataAccess.GetDataTable("SELECT cmenu_uniqueid FROM usermenu WHERE usc_code = @user", "user", userCode)
        End Function
    End Class

    Public Class OPBillBLL

        ' Patient, visit and bill header of a consolidated bill, shared by its queries.
        Private Const BillHeader As String = "SELECT p.pt_no, b.op_no, p.ptc_name, " & DataAccess.PatientAge & " AS age, p.ptd_dob, " &
            "p.ptc_loadd1, p.ptc_loadd2, v.opccacr, cu.cuc_name, b.opd_date, v.vsd_date AS visitdate, d.doc_name, p.nationalid, b.employeeid, b.empname, " &
            "i.inc_desc, i.ins_policyno, i.poc_name, cu.cuc_gstin, v.ins_slno, v.sc_code, " & DataAccess.DefaultCurrency & " AS currancy, " &
            "b.opn_cancel, b.opn_refund, b.opc_copayded_split, b.opn_copayded_credit, b.opn_credit, b.opn_saletaxcopayded, b.opn_cesscopayded, " &
            "b.rpn_deduct, b.rpn_copayment, b.tottax, b.totcess, b.opn_advance, b.rpn_ptpayable, b.opn_round, b.opn_gross, b.opn_discount, b.opn_netamt, " &
            "c.cnc_desc, u.usc_name, b.opc_desc"
        Private Const BillJoins As String = " FROM opconsbill b JOIN visit v ON v.vscslno = b.vscslno JOIN patient p ON p.pt_no = v.pt_no " &
            "LEFT JOIN customer cu ON cu.cuc_code = v.cuc_code LEFT JOIN insurance i ON i.ins_slno = v.ins_slno LEFT JOIN doctor d ON d.doc_code = b.doc_code " &
            "LEFT JOIN counter c ON c.cnc_code = b.cnc_code LEFT JOIN users u ON u.usc_code = b.usc_code"
        ' Service lines with their category, for the detail and the estimate; @desctype N puts the
        ' doctor's name in every description, Y only in those of visit (consultation) services.
        Private Const ServiceLines As String = "SELECT l.rpc_scheme, l.groamt, l.rpn_disamt, l.rpn_deduct, l.rpn_copayment, l.cramt, s.pc_code, g.pcc_desc, l.rp_no, " &
            "l.disper, l.rpn_copaymentper, l.taxper, l.taxch + l.taxcr AS tottax, l.paypay, l.taxch, l.taxcr, s.pdc_alias, " &
            "s.pdc_desc || CASE WHEN d.doc_name IS NOT NULL AND (@desctype = 'N' OR s.pdc_visit = 'Y') THEN ' - ' || d.doc_name ELSE '' END AS pdc_desc, " &
            "l.cessch + l.cesscr AS totcess, l.cessch, l.cesscr, s.cpt_code, l.rpn_qty, l.rpn_refund, l.rpn_ptpayable, v.opccacr AS billtype " &
            "FROM opbilldetail l JOIN visit v ON v.vscslno = l.vscslno JOIN service s ON s.pdc_code = l.pdc_code JOIN category g ON g.pc_code = s.pc_code " &
            "LEFT JOIN doctor d ON d.doc_code = l.doc_code "

        ''' <summary>
        ''' The bill's header columns on every row, one row per category of the bill with its lines'
        ''' amounts summed, by category; a bill with no lines gives its header row alone.
        ''' </summary>
        Public Function GetConsolidatedPrintPatient(ByVal opcslno As String, ByVal flag As String) As DataTable
            Return DataAccess.GetDataTable(BillHeader & ", l.pcc_desc, l.gross, l.opdn_discount, l.net, l.taxch, l.taxcr, l.cessch, l.cesscr, l.rpn_notinsured" & BillJoins &
                " LEFT JOIN LATERAL (SELECT s.pc_code, g.pcc_desc, sum(l.groamt) AS gross, sum(l.rpn_disamt) AS opdn_discount, sum(l.groamt - l.rpn_disamt) AS net, " &
                "sum(l.taxch) AS taxch, sum(l.taxcr) AS taxcr, sum(l.cessch) AS cessch, sum(l.cesscr) AS cesscr, sum(l.rpn_notinsured) AS rpn_notinsured " &
                "FROM opbilldetail l JOIN service s ON s.pdc_code = l.pdc_code JOIN category g ON g.pc_code = s.pc_code " &
                "WHERE l.opcslno = b.opcslno GROUP BY s.pc_code, g.pcc_desc) l ON true WHERE b.opcslno::text = @opcslno ORDER BY l.pc_code", "opcslno", opcslno)
        End Function

        Public Function GetVatEnabledFlag(ByVal hoCode As String) As String
            Return DataAccess.GetValue("SELECT mhc_vatenabled FROM hospital WHERE mh_code = @hocode", "hocode", hoCode) & ""
        End Function

        ''' <summary>
        ''' The default currency (CURRANCY) and its coin's name (COINNOTATION).
        ''' </summary>
        Public Function GetCurrencyAsDt() As DataTable
            Return DataAccess.GetDataTable("SELECT currancy, coinnotation FROM currency WHERE cuc_default = 'Y'")
        End Function

        ''' <summary>
        ''' How many prints of the kind (D detail, S summary) are recorded for the bill.
        ''' </summary>
        Public Function GetPrintCount(ByVal opcslno As String, ByVal printType As String) As Integer
            Return DataAccess.GetValue("SELECT count(*) FROM opbillprint WHERE opcslno::text = @opcslno AND opc_type = @type", "opcslno", opcslno, "type", printType)
        End Function

        Public Sub UpdateBillForPrint(ByVal opcslno As String, ByVal printType As String)
            DataAccess.GetDataTable("INSERT INTO opbillprint (opcslno, opc_type) SELECT @opcslno::integer, @type", "opcslno", opcslno, "type", printType)
        End Sub

        ''' <summary>
        ''' The bill's lines ordered by category, and by package number among package lines.
        ''' </summary>
        Public Function GetConsolidatedPrint(ByVal opcslno As String, ByVal desctype As String) As DataTable
            Return DataAccess.GetDataTable(ServiceLines & "WHERE l.opcslno::text = @opcslno ORDER BY s.pc_code, l.rp_no, l.lineid", "opcslno", opcslno, "desctype", desctype)
        End Function

        Public Function GetPaymentModewiseAmount(ByVal opcslno As String) As DataTable
            Return DataAccess.GetDataTable("SELECT opn_bank AS bank, opn_credit AS credit, opn_cheque AS cheque, opn_card AS card, opn_cash AS cash, bp_code, " &
                "opc_hosbkccode, bkc_desc, bpc_paytypes FROM opconsbill WHERE opcslno::text = @opcslno", "opcslno", opcslno)
        End Function

        ''' <summary>
        ''' The bill's master row; a payment mode that was not used comes back empty.
        ''' </summary>
        Public Function GetConsoleBillMast(ByVal opcslno As String) As DataTable
            Return DataAccess.GetDataTable("SELECT NULLIF(opn_cash, 0) AS opn_cash, NULLIF(opn_cheque, 0) AS opn_cheque, opd_expdate, opc_chqno, " &
                "NULLIF(opn_card, 0) AS opn_card, opc_cardno, op_no FROM opconsbill WHERE opcslno::text = @opcslno", "opcslno", opcslno)
        End Function

        Public Function GetDueCollectionDetailsForPrint(ByVal opcslno As String) As DataTable
            Return DataAccess.GetDataTable("SELECT dbc_module, dbc_billno, dbd_billdate, dbn_billamt, dbn_dueamt, dbn_collamt FROM duecollection " &
                "WHERE opcslno::text = @opcslno ORDER BY dbn_slno", "opcslno", opcslno)
        End Function

        Public Function FillVisitdetails(ByVal ptno As String, ByVal hoCode As String, ByVal vscslno As String) As DataTable
            Return DataAccess.GetDataTable("SELECT p.pt_no, p.ptc_name, " & DataAccess.PatientAge & " AS agegender, p.ptd_dob, " &
                "p.ptc_loadd1, p.ptc_loadd2, v.vsd_date, i.inc_desc, p.ptc_mobile, p.ptc_email, i.poc_name, v.sc_code, p.ptc_desc, v.opccacr " &
                "FROM visit v JOIN patient p ON p.pt_no = v.pt_no LEFT JOIN insurance i ON i.ins_slno = v.ins_slno " &
                "WHERE v.vscslno::text = @vscslno AND v.pt_no = @ptno AND v.mh_code = @hocode", "vscslno", vscslno, "ptno", ptno, "hocode", hoCode)
        End Function

        Public Function GetScheme(ByVal scCode As String) As String
            Return DataAccess.GetValue("SELECT scc_desc FROM scheme WHERE sc_code = @sccode", "sccode", scCode) & ""
        End Function

        ''' <summary>
        ''' The visit's services ordered by the doctors in doCode, given as text ready for an SQL
        ''' list (D1','D2); it is split here, never spliced into the SQL.
        ''' </summary>
        Public Function GetConsolidatedApproximatePrint(ByVal vscslno As String, ByVal doCode As String) As DataTable
            Return DataAccess.GetDataTable(ServiceLines & "WHERE l.vscslno::text = @vscslno AND l.doc_code = ANY(string_to_array(@docode, ''',''')) " &
                "ORDER BY s.pc_code, l.rp_no, l.lineid", "vscslno", vscslno, "docode", doCode, "desctype", "N")
        End Function

        ''' <summary>
        ''' The refunded tax of each refund of the visit's services.
        ''' </summary>
        Public Function GetRefundBillDetail(ByVal vscslno As String) As DataTable
            Return DataAccess.GetDataTable("SELECT sum(r.rfn_tottaxch) AS rfn_tottaxch, sum(r.rfn_tottaxcr) AS rfn_tottaxcr FROM oprefunddetail r " &
                "JOIN opbilldetail l ON l.lineid = r.lineid WHERE l.vscslno::text = @vscslno GROUP BY r.rocslno ORDER BY r.rocslno", "vscslno", vscslno)
        End Function

    End Class

    Public Class OPConsolidateRefundBLL

        ''' <summary>
        ''' The refund's header columns on every row, one row per refunded line, by category.
        ''' </summary>
        Public Function ConsolidatedRefundDetails(ByVal rocslno As String, ByVal flag As String) As DataTable
            Return DataAccess.GetDataTable("SELECT r.roc_cancel, p.ptc_name, " & DataAccess.PatientAge & " AS age, p.ptc_loadd1, p.ptc_loadd2, " &
                "v.opccacr AS rpc_cacr, cu.cuc_name, " & DataAccess.DefaultCurrency & " AS currancy, r.ro_no, d.doc_name, r.rfd_date, " &
                "p.ptd_dob, p.pt_no, b.op_no, v.ins_slno, v.sc_code, r.ron_ptpayable, r.ron_gross, r.ron_discount, r.ron_tottax, r.ron_netamt, r.ron_totdeduct, " &
                "r.ron_totcopayment, r.ron_credit, r.ron_copayded_credit, r.roc_copayded_split, r.saletaxcr, r.saletaxch, r.ron_saletaxcopayded, r.opc_remarks, " &
                "s.pc_code, g.pcc_desc, x.rfn_tottaxch, x.rfn_tottaxcr, x.rfn_tottaxch + x.rfn_tottaxcr AS rfn_tottax, x.rfn_disamt, x.groamt, x.rpn_rtdeduct, " &
                "x.rpn_rtcopayment, x.cramt, x.paypay, l.rpc_scheme, x.rfn_netamt, s.pdc_desc, l.rpn_rate, x.rfn_qty " &
                "FROM oprefund r JOIN opconsbill b ON b.opcslno = r.opcslno JOIN visit v ON v.vscslno = b.vscslno JOIN patient p ON p.pt_no = v.pt_no " &
                "LEFT JOIN customer cu ON cu.cuc_code = v.cuc_code LEFT JOIN doctor d ON d.doc_code = b.doc_code " &
                "JOIN oprefunddetail x ON x.rocslno = r.rocslno JOIN opbilldetail l ON l.lineid = x.lineid JOIN service s ON s.pdc_code = l.pdc_code " &
                "JOIN category g ON g.pc_code = s.pc_code WHERE r.rocslno::text = @rocslno ORDER BY s.pc_code, l.lineid", "rocslno", rocslno)
        End Function

        ''' <summary>
        ''' The insurance's name and policy number, or the scheme's name when there is no insurance.
        ''' </summary>
        Public Function GetRefundInsurance(ByVal insSlno As String, ByVal scCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT inc_desc, ins_policyno FROM insurance WHERE ins_slno::text = @insslno " &
                "UNION ALL SELECT scc_desc, '' FROM scheme WHERE sc_code = @sccode AND @insslno = ''", "insslno", insSlno, "sccode", scCode)
        End Function

    End Class

End Namespace
