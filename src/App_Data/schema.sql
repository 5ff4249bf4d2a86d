-- Schema of the outpatient consolidated bill prints, with the settings rows every request needs.

CREATE TABLE hospital (
    mh_code        varchar(10) PRIMARY KEY,
    mhc_name       varchar(100) NOT NULL,
    mhc_address    varchar(200) NOT NULL DEFAULT '',
    mhn_decimal    integer NOT NULL DEFAULT 2,
    mhc_vatenabled char(1) NOT NULL DEFAULT 'Y'
);

CREATE TABLE currency (
    currancy     varchar(30) NOT NULL,
    coinnotation varchar(30) NOT NULL,
    cuc_default  char(1) NOT NULL DEFAULT 'Y'
);

CREATE TABLE users (
    usc_code varchar(20) PRIMARY KEY,
    usc_name varchar(100) NOT NULL
);

CREATE TABLE usermenu (
    usc_code       varchar(20) NOT NULL REFERENCES users,
    cmenu_uniqueid varchar(60) NOT NULL
);

CREATE TABLE portalsettings (
    mh_code             varchar(10) NOT NULL REFERENCES hospital,
    psc_defportaluscode varchar(20) NOT NULL REFERENCES users
);

CREATE TABLE counter (
    cnc_code varchar(10) PRIMARY KEY,
    cnc_desc varchar(60) NOT NULL
);

CREATE TABLE patient (
    pt_no      varchar(20) PRIMARY KEY,
    ptc_name   varchar(100) NOT NULL,
    ptc_sex    char(1) NOT NULL DEFAULT '',
    ptd_dob    date,
    ptc_loadd1 varchar(100) NOT NULL DEFAULT '',
    ptc_loadd2 varchar(100) NOT NULL DEFAULT '',
    nationalid varchar(30) NOT NULL DEFAULT '',
    ptc_mobile varchar(20) NOT NULL DEFAULT '',
    ptc_email  varchar(60) NOT NULL DEFAULT '',
    ptc_desc   varchar(30) NOT NULL DEFAULT ''
);

CREATE TABLE doctor (
    doc_code varchar(10) PRIMARY KEY,
    doc_name varchar(100) NOT NULL
);

-- Credit customers (the company that a credit bill is charged to).
CREATE TABLE customer (
    cuc_code   varchar(10) PRIMARY KEY,
    cuc_name   varchar(100) NOT NULL,
    cuc_gstin  varchar(30) NOT NULL DEFAULT ''
);

CREATE TABLE insurance (
    ins_slno     integer PRIMARY KEY,
    inc_desc     varchar(100) NOT NULL,
    ins_policyno varchar(40) NOT NULL DEFAULT '',
    poc_name     varchar(100) NOT NULL DEFAULT ''
);

CREATE TABLE scheme (
    sc_code  varchar(10) PRIMARY KEY,
    scc_desc varchar(100) NOT NULL
);

CREATE TABLE category (
    pc_code  varchar(10) PRIMARY KEY,
    pcc_desc varchar(60) NOT NULL
);

-- Services; pdc_visit marks a consultation (visit) service.
CREATE TABLE service (
    pdc_code  varchar(20) PRIMARY KEY,
    pc_code   varchar(10) NOT NULL REFERENCES category,
    pdc_desc  varchar(100) NOT NULL,
    pdc_alias varchar(60) NOT NULL DEFAULT '',
    cpt_code  varchar(20) NOT NULL DEFAULT '',
    pdc_visit char(1) NOT NULL DEFAULT 'N'
);

CREATE TABLE visit (
    vscslno  integer PRIMARY KEY,
    pt_no    varchar(20) NOT NULL REFERENCES patient,
    mh_code  varchar(10) NOT NULL REFERENCES hospital,
    vsd_date timestamp NOT NULL,
    opccacr  varchar(10) NOT NULL DEFAULT 'Cash',
    cuc_code varchar(10) REFERENCES customer,
    ins_slno integer REFERENCES insurance,
    sc_code  varchar(10) REFERENCES scheme
);

-- Consolidated bill of a visit: its totals and how it was paid.
CREATE TABLE opconsbill (
    opcslno             integer PRIMARY KEY,
    op_no               varchar(20) NOT NULL,
    vscslno             integer NOT NULL REFERENCES visit,
    doc_code            varchar(10) REFERENCES doctor,
    opd_date            timestamp NOT NULL,
    opn_cancel          char(1) NOT NULL DEFAULT '',
    cnc_code            varchar(10) REFERENCES counter,
    usc_code            varchar(20) REFERENCES users,
    opc_desc            varchar(200) NOT NULL DEFAULT '',
    employeeid          varchar(20),
    empname             varchar(100),
    opn_gross           numeric(14,3) NOT NULL DEFAULT 0,
    opn_discount        numeric(14,3) NOT NULL DEFAULT 0,
    opn_netamt          numeric(14,3) NOT NULL DEFAULT 0,
    opn_round           numeric(14,3),
    opn_refund          numeric(14,3) NOT NULL DEFAULT 0,
    opn_advance         numeric(14,3) NOT NULL DEFAULT 0,
    opn_credit          numeric(14,3) NOT NULL DEFAULT 0,
    opn_copayded_credit numeric(14,3) NOT NULL DEFAULT 0,
    opc_copayded_split  char(1) NOT NULL DEFAULT 'N',
    opn_saletaxcopayded numeric(14,3) NOT NULL DEFAULT 0,
    opn_cesscopayded    numeric(14,3) NOT NULL DEFAULT 0,
    rpn_deduct          numeric(14,3) NOT NULL DEFAULT 0,
    rpn_copayment       numeric(14,3) NOT NULL DEFAULT 0,
    tottax              numeric(14,3) NOT NULL DEFAULT 0,
    totcess             numeric(14,3) NOT NULL DEFAULT 0,
    rpn_ptpayable       numeric(14,3) NOT NULL DEFAULT 0,
    opn_cash            numeric(14,3) NOT NULL DEFAULT 0,
    opn_cheque          numeric(14,3) NOT NULL DEFAULT 0,
    opc_chqno           varchar(30) NOT NULL DEFAULT '',
    opd_expdate         date,
    opn_card            numeric(14,3) NOT NULL DEFAULT 0,
    opc_cardno          varchar(30) NOT NULL DEFAULT '',
    opn_bank            numeric(14,3) NOT NULL DEFAULT 0,
    bp_code             varchar(10) NOT NULL DEFAULT '',
    bpc_paytypes        varchar(30) NOT NULL DEFAULT '',
    opc_hosbkccode      varchar(10) NOT NULL DEFAULT '',
    bkc_desc            varchar(60) NOT NULL DEFAULT ''
);

-- Services of a visit; opcslno is set once the line is billed.
CREATE TABLE opbilldetail (
    lineid           serial PRIMARY KEY,
    vscslno          integer NOT NULL REFERENCES visit,
    opcslno          integer REFERENCES opconsbill,
    doc_code         varchar(10) REFERENCES doctor,
    pdc_code         varchar(20) NOT NULL REFERENCES service,
    rp_no            varchar(20) NOT NULL DEFAULT '',
    rpc_scheme       char(1) NOT NULL DEFAULT 'N',
    rpn_qty          numeric(10,2) NOT NULL DEFAULT 1,
    rpn_rate         numeric(14,3) NOT NULL DEFAULT 0,
    groamt           numeric(14,3) NOT NULL DEFAULT 0,
    rpn_disamt       numeric(14,3) NOT NULL DEFAULT 0,
    disper           numeric(6,2) NOT NULL DEFAULT 0,
    rpn_deduct       numeric(14,3) NOT NULL DEFAULT 0,
    rpn_copayment    numeric(14,3) NOT NULL DEFAULT 0,
    rpn_copaymentper numeric(6,2) NOT NULL DEFAULT 0,
    cramt            numeric(14,3) NOT NULL DEFAULT 0,
    paypay           numeric(14,3) NOT NULL DEFAULT 0,
    taxper           numeric(6,2) NOT NULL DEFAULT 0,
    taxch            numeric(14,3) NOT NULL DEFAULT 0,
    taxcr            numeric(14,3) NOT NULL DEFAULT 0,
    cessch           numeric(14,3) NOT NULL DEFAULT 0,
    cesscr           numeric(14,3) NOT NULL DEFAULT 0,
    rpn_notinsured   numeric(14,3) NOT NULL DEFAULT 0,
    rpn_ptpayable    numeric(14,3) NOT NULL DEFAULT 0,
    rpn_refund       numeric(14,3) NOT NULL DEFAULT 0
);

-- Prints of a bill, by kind: D detail, S summary.
CREATE TABLE opbillprint (
    opcslno     integer NOT NULL,
    opc_type    char(1) NOT NULL,
    opd_printed timestamp NOT NULL DEFAULT now()
);

-- Earlier bills whose dues a consolidated bill settled.
CREATE TABLE duecollection (
    opcslno      integer NOT NULL REFERENCES opconsbill,
    dbn_slno     integer NOT NULL,
    dbc_module   varchar(20) NOT NULL,
    dbc_billno   varchar(20) NOT NULL,
    dbd_billdate date NOT NULL,
    dbn_billamt  numeric(14,3) NOT NULL,
    dbn_dueamt   numeric(14,3) NOT NULL,
    dbn_collamt  numeric(14,3) NOT NULL
);

CREATE TABLE oprefund (
    rocslno             integer PRIMARY KEY,
    ro_no               varchar(20) NOT NULL,
    opcslno             integer NOT NULL REFERENCES opconsbill,
    rfd_date            timestamp NOT NULL,
    roc_cancel          char(1) NOT NULL DEFAULT '',
    ron_gross           numeric(14,3) NOT NULL DEFAULT 0,
    ron_discount        numeric(14,3) NOT NULL DEFAULT 0,
    ron_tottax          numeric(14,3) NOT NULL DEFAULT 0,
    ron_netamt          numeric(14,3) NOT NULL DEFAULT 0,
    ron_totdeduct       numeric(14,3) NOT NULL DEFAULT 0,
    ron_totcopayment    numeric(14,3) NOT NULL DEFAULT 0,
    ron_credit          numeric(14,3) NOT NULL DEFAULT 0,
    ron_copayded_credit numeric(14,3) NOT NULL DEFAULT 0,
    roc_copayded_split  char(1) NOT NULL DEFAULT 'N',
    saletaxch           numeric(14,3) NOT NULL DEFAULT 0,
    saletaxcr           numeric(14,3) NOT NULL DEFAULT 0,
    ron_saletaxcopayded numeric(14,3) NOT NULL DEFAULT 0,
    ron_ptpayable       numeric(14,3) NOT NULL DEFAULT 0,
    opc_remarks         varchar(200) NOT NULL DEFAULT ''
);

-- Refunded quantities and amounts of bill lines.
CREATE TABLE oprefunddetail (
    rocslno         integer NOT NULL REFERENCES oprefund,
    lineid          integer NOT NULL REFERENCES opbilldetail,
    rfn_qty         numeric(10,2) NOT NULL DEFAULT 1,
    groamt          numeric(14,3) NOT NULL DEFAULT 0,
    rfn_disamt      numeric(14,3) NOT NULL DEFAULT 0,
    rpn_rtdeduct    numeric(14,3) NOT NULL DEFAULT 0,
    rpn_rtcopayment numeric(14,3) NOT NULL DEFAULT 0,
    cramt           numeric(14,3) NOT NULL DEFAULT 0,
    paypay          numeric(14,3) NOT NULL DEFAULT 0,
    rfn_netamt      numeric(14,3) NOT NULL DEFAULT 0,
    rfn_tottaxch    numeric(14,3) NOT NULL DEFAULT 0,
    rfn_tottaxcr    numeric(14,3) NOT NULL DEFAULT 0
);

INSERT INTO hospital (mh_code, mhc_name, mhc_address, mhn_decimal, mhc_vatenabled)
VALUES ('MH01', 'City General Hospital', '12 Harbour Road, Dubai', 2, 'Y');

INSERT INTO currency (currancy, coinnotation) VALUES ('Dirham', 'Fils');
