-- Rows the print tests run on; the hospital MH01 and the currency come with the schema.
INSERT INTO users (usc_code, usc_name) VALUES ('U1', 'Anna Cashier'), ('U2', 'Ben Supervisor'), ('PORTAL', 'Portal User');
INSERT INTO usermenu (usc_code, cmenu_uniqueid) VALUES ('U2', 'ALLOW_ORIGINAL_CONSOLIDATE_PRINT'), ('PORTAL', 'ALLOW_ORIGINAL_CONSOLIDATE_PRINT');
INSERT INTO hospital (mh_code, mhc_name, mhc_vatenabled) VALUES ('MH02', 'City Clinic', 'N');
INSERT INTO portalsettings (mh_code, psc_defportaluscode) VALUES ('MH01', 'PORTAL');
INSERT INTO counter (cnc_code, cnc_desc) VALUES ('C1', 'Main Counter');
INSERT INTO doctor (doc_code, doc_name) VALUES ('D1', 'Dr. Omar Haddad'), ('D2', 'Dr. Lina Saleh');
INSERT INTO patient (pt_no, ptc_name, ptc_sex, ptd_dob, ptc_loadd1, ptc_loadd2, nationalid, ptc_mobile, ptc_email, ptc_desc)
VALUES ('PT100', 'Sara Khan', 'F', '1990-04-12', '5 Palm Street', 'Deira', '784-1990-1', '0501234567', 'sara@example.com', 'General');
INSERT INTO customer (cuc_code, cuc_name, cuc_gstin) VALUES ('CU1', 'Gulf Trading', 'GST-778');
INSERT INTO insurance (ins_slno, inc_desc, ins_policyno, poc_name) VALUES (1, 'Oasis Insurance', 'POL-5561', 'Gold Plan');
INSERT INTO scheme (sc_code, scc_desc) VALUES ('SC1', 'Corporate Scheme');
INSERT INTO category (pc_code, pcc_desc) VALUES ('01', 'Consultation'), ('02', 'Laboratory'), ('03', 'Package');
INSERT INTO service (pdc_code, pc_code, pdc_desc, pdc_alias, cpt_code, pdc_visit) VALUES
 ('CON1', '01', 'General Consultation', 'CONSULT', '99213', 'Y'),
 ('LAB1', '02', 'Complete Blood Count', 'CBC', '85025', 'N'),
 ('LAB2', '02', 'Lipid Profile', 'LIPID', '80061', 'N'),
 ('PKG1', '03', 'Check-up Package A', 'PACKAGE A', '', 'N'),
 ('PKG2', '03', 'Check-up Package B', 'PACKAGE B', '', 'N');

-- Visit 10, bill 10: a cash bill paid by cash, cheque and card.
INSERT INTO visit (vscslno, pt_no, mh_code, vsd_date, opccacr) VALUES (10, 'PT100', 'MH01', '2026-11-02 09:00', 'Cash');
INSERT INTO opconsbill (opcslno, op_no, vscslno, doc_code, opd_date, cnc_code, usc_code, opc_desc, opn_gross, opn_discount, opn_netamt,
    rpn_ptpayable, opn_cash, opn_cheque, opc_chqno, opd_expdate, opn_card, opc_cardno)
VALUES (10, 'OPC-0010', 10, 'D1', '2026-11-02 10:15', 'C1', 'U1', 'Paid at the counter', 600, 0, 600,
    600, 100, 200, 'CHQ-4411', '2027-01-31', 300, '4111-XXXX-1111');
INSERT INTO opbilldetail (vscslno, opcslno, doc_code, pdc_code, rpn_rate, groamt, rpn_ptpayable) VALUES
 (10, 10, 'D1', 'CON1', 200, 200, 200), (10, 10, 'D1', 'LAB1', 400, 400, 400);

-- Visit 11, bill 11: paid by cash alone.
INSERT INTO visit (vscslno, pt_no, mh_code, vsd_date, opccacr) VALUES (11, 'PT100', 'MH01', '2026-11-03 09:00', 'Cash');
INSERT INTO opconsbill (opcslno, op_no, vscslno, doc_code, opd_date, cnc_code, usc_code, opn_gross, opn_netamt, rpn_ptpayable, opn_cash)
VALUES (11, 'OPC-0011', 11, 'D1', '2026-11-03 11:00', 'C1', 'U1', 150.25, 150.25, 150.25, 150.25);
INSERT INTO opbilldetail (vscslno, opcslno, doc_code, pdc_code, rpn_rate, groamt, rpn_ptpayable) VALUES (11, 11, 'D1', 'CON1', 150.25, 150.25, 150.25);

-- Visit 20, bill 20: a cash bill over two categories and two packages, with a discount and a
-- refund, paid part cash, part card.
INSERT INTO service (pdc_code, pc_code, pdc_desc, pdc_alias, cpt_code, pdc_visit) VALUES
 ('PKA1', '03', 'Fasting Glucose', 'PACKAGE A', '', 'N'),
 ('PKA2', '03', 'Urine Routine', 'PACKAGE A', '', 'N'),
 ('PKB1', '03', 'Chest X-Ray', 'PACKAGE B', '', 'N');
INSERT INTO visit (vscslno, pt_no, mh_code, vsd_date, opccacr) VALUES (20, 'PT100', 'MH01', '2026-11-05 08:30', 'Cash');
INSERT INTO opconsbill (opcslno, op_no, vscslno, doc_code, opd_date, cnc_code, usc_code, opn_gross, opn_discount, opn_netamt, opn_refund,
    rpn_ptpayable, opn_cash, opn_card, opc_hosbkccode, bpc_paytypes)
VALUES (20, 'OPC-0020', 20, 'D1', '2026-11-05 09:40', 'C1', 'U1', 1800, 20, 1780, 50, 1730, 730, 1000, 'HB1', 'Visa Card');
INSERT INTO opbilldetail (vscslno, opcslno, doc_code, pdc_code, rp_no, rpn_rate, groamt, rpn_disamt, disper, paypay, rpn_ptpayable, rpn_refund) VALUES
 (20, 20, 'D1', 'CON1', '', 200, 200, 20, 10, 180, 180, 0),
 (20, 20, 'D2', 'LAB1', '', 400, 400, 0, 0, 400, 400, 50),
 (20, 20, 'D2', 'LAB2', '', 300, 300, 0, 0, 300, 300, 0),
 (20, 20, 'D2', 'PKA1', 'P1', 250, 250, 0, 0, 250, 250, 0),
 (20, 20, 'D2', 'PKA2', 'P1', 150, 150, 0, 0, 150, 150, 0),
 (20, 20, 'D2', 'PKB1', 'P2', 500, 500, 0, 0, 500, 500, 0);

-- Visit 21, bill 21: an insured credit bill, one line outside the scheme.
INSERT INTO visit (vscslno, pt_no, mh_code, vsd_date, opccacr, cuc_code, ins_slno) VALUES (21, 'PT100', 'MH01', '2026-11-06 08:30', 'Credit', 'CU1', 1);
INSERT INTO opconsbill (opcslno, op_no, vscslno, doc_code, opd_date, cnc_code, usc_code, opn_gross, opn_netamt, opn_credit, opn_copayded_credit,
    opc_copayded_split, opn_saletaxcopayded, rpn_deduct, rpn_copayment, tottax, rpn_ptpayable, opn_cash)
VALUES (21, 'OPC-0021', 21, 'D1', '2026-11-06 09:10', 'C1', 'U1', 900, 900, 610, 90, 'Y', 4.5, 20, 70, 45, 304.5, 304.5);
INSERT INTO opbilldetail (vscslno, opcslno, doc_code, pdc_code, rpc_scheme, rpn_rate, groamt, rpn_deduct, rpn_copayment, cramt, paypay,
    taxper, taxch, taxcr, rpn_notinsured, rpn_ptpayable) VALUES
 (21, 21, 'D1', 'CON1', 'Y', 300, 300, 20, 30, 250, 50, 5, 2.5, 12.5, 0, 52.5),
 (21, 21, 'D1', 'LAB1', 'Y', 400, 400, 0, 40, 360, 40, 5, 2, 18, 0, 42),
 (21, 21, 'D1', 'LAB2', 'N', 200, 200, 0, 0, 0, 200, 5, 10, 0, 200, 210);
INSERT INTO opbillprint (opcslno, opc_type) VALUES (20, 'S'), (20, 'S');

-- Visit 22, bill 22: a cancelled cash bill of three lines with a round off.
INSERT INTO visit (vscslno, pt_no, mh_code, vsd_date, opccacr) VALUES (22, 'PT100', 'MH01', '2026-11-07 08:30', 'Cash');
INSERT INTO opconsbill (opcslno, op_no, vscslno, doc_code, opd_date, opn_cancel, cnc_code, usc_code, opn_gross, opn_discount, opn_netamt, opn_round,
    rpn_ptpayable, opn_cash)
VALUES (22, 'OPC-0022', 22, 'D2', '2026-11-07 09:00', 'C', 'C1', 'U1', 520.75, 25.5, 495.25, -0.25, 495, 495);
INSERT INTO opbilldetail (vscslno, opcslno, doc_code, pdc_code, rpn_rate, groamt, rpn_disamt, paypay) VALUES
 (22, 22, 'D2', 'CON1', 150, 150, 0, 150), (22, 22, 'D2', 'LAB1', 255.25, 255.25, 25.5, 229.75), (22, 22, 'D2', 'LAB2', 115.5, 115.5, 0, 115.5);

-- Refund 30 of bill 20 (cash): five lines in three categories.
INSERT INTO oprefund (rocslno, ro_no, opcslno, rfd_date, ron_gross, ron_discount, ron_netamt, ron_ptpayable, opc_remarks)
VALUES (30, 'RF-0030', 20, '2026-11-08 12:00', 1300, 20, 1280, 1280, 'Not performed');
INSERT INTO oprefunddetail (rocslno, lineid, groamt, rfn_disamt, paypay, rfn_netamt)
SELECT 30, lineid, groamt, rpn_disamt, paypay, groamt - rpn_disamt FROM opbilldetail WHERE opcslno = 20 AND pdc_code <> 'PKB1';

-- Refund 31 of bill 21 (insured credit): one line in the scheme, one outside it.
INSERT INTO oprefund (rocslno, ro_no, opcslno, rfd_date, ron_gross, ron_netamt, ron_tottax, ron_totdeduct, ron_totcopayment, ron_credit,
    ron_copayded_credit, roc_copayded_split, saletaxch, saletaxcr, ron_saletaxcopayded, ron_ptpayable)
VALUES (31, 'RF-0031', 21, '2026-11-09 12:00', 500, 500, 25, 20, 30, 250, 50, 'Y', 12.5, 12.5, 2.5, 262.5);
INSERT INTO oprefunddetail (rocslno, lineid, groamt, rpn_rtdeduct, rpn_rtcopayment, cramt, paypay, rfn_netamt, rfn_tottaxch, rfn_tottaxcr)
SELECT 31, lineid, groamt, rpn_deduct, rpn_copayment, cramt, paypay, groamt, taxch, taxcr FROM opbilldetail WHERE opcslno = 21 AND pdc_code IN ('CON1', 'LAB2');

-- Refund 32 of bill 22, cancelled.
INSERT INTO oprefund (rocslno, ro_no, opcslno, rfd_date, roc_cancel, ron_gross, ron_netamt, ron_ptpayable)
VALUES (32, 'RF-0032', 22, '2026-11-10 12:00', 'C', 150, 150, 150);
INSERT INTO oprefunddetail (rocslno, lineid, groamt, paypay, rfn_netamt) SELECT 32, lineid, groamt, paypay, groamt FROM opbilldetail WHERE opcslno = 22 AND pdc_code = 'CON1';

-- Bill 20 settled the dues of three earlier bills from two modules.
INSERT INTO duecollection (opcslno, dbn_slno, dbc_module, dbc_billno, dbd_billdate, dbn_billamt, dbn_dueamt, dbn_collamt) VALUES
 (20, 1, 'OP', 'OP-0101', '2026-09-01', 500, 200, 200),
 (20, 2, 'Pharmacy', 'PH-0077', '2026-09-15', 120.5, 60.25, 60.25),
 (20, 3, 'OP', 'OP-0140', '2026-10-02', 800, 300, 150);

-- Visit 40: services ordered by two doctors, not yet billed, for an estimate.
INSERT INTO visit (vscslno, pt_no, mh_code, vsd_date, opccacr) VALUES (40, 'PT100', 'MH01', '2026-11-12 08:00', 'Cash');
INSERT INTO opbilldetail (vscslno, doc_code, pdc_code, rp_no, rpn_rate, groamt, rpn_disamt, paypay, taxper, taxch) VALUES
 (40, 'D1', 'CON1', '', 250, 250, 25, 225, 5, 11.25),
 (40, 'D2', 'LAB1', '', 400, 400, 0, 400, 5, 20),
 (40, 'D2', 'PKA1', 'P1', 250, 250, 0, 250, 0, 0),
 (40, 'D2', 'PKA2', 'P1', 150, 150, 0, 150, 0, 0);

-- Visit 41: under a scheme that covers all its services.
INSERT INTO visit (vscslno, pt_no, mh_code, vsd_date, opccacr, cuc_code, sc_code) VALUES (41, 'PT100', 'MH01', '2026-11-13 08:00', 'Credit', 'CU1', 'SC1');
INSERT INTO opbilldetail (vscslno, doc_code, pdc_code, rpc_scheme, rpn_rate, groamt, cramt, taxper, taxcr) VALUES
 (41, 'D1', 'CON1', 'Y', 300, 300, 300, 5, 15), (41, 'D1', 'LAB2', 'Y', 300, 300, 300, 5, 15);

-- Refund 33, a second refund of bill 21 (visit 21), with its own tax.
INSERT INTO oprefund (rocslno, ro_no, opcslno, rfd_date, ron_gross, ron_netamt, ron_tottax, ron_credit, ron_ptpayable)
VALUES (33, 'RF-0033', 21, '2026-11-11 12:00', 400, 400, 20, 360, 42);
INSERT INTO oprefunddetail (rocslno, lineid, groamt, rpn_rtcopayment, cramt, paypay, rfn_netamt, rfn_tottaxch, rfn_tottaxcr)
SELECT 33, lineid, groamt, rpn_copayment, cramt, paypay, groamt, taxch, taxcr FROM opbilldetail WHERE opcslno = 21 AND pdc_code = 'LAB1';
