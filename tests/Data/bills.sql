-- Rows the print tests run on; the hospital MH01 and the currency come with the schema.
INSERT INTO users (usc_code, usc_name) VALUES ('U1', 'Anna Cashier'), ('U2', 'Ben Supervisor'), ('PORTAL', 'Portal User');
INSERT INTO usermenu (usc_code, cmenu_uniqueid) VALUES ('U2', 'ALLOW_ORIGINAL_CONSOLIDATE_PRINT');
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
