-- Tables that the procedure-request page reads and writes (PostgreSQL).
CREATE TABLE hospital (
    ho_code integer PRIMARY KEY,
    hospitalname text, hospitaladdress1 text, hospitaladdress2 text, hospitaladdress3 text, hospitaladdress4 text,
    mailserverip text, smtpport integer, flashmail text, mailidpwd text, sslenable text,
    hoc_web_imagepath text, ftp_imagepath text, ftp_username text, ftp_password text,
    decimal_format text NOT NULL DEFAULT '0.00',
    eauth_flag char(1) NOT NULL DEFAULT 'N'
);
CREATE TABLE eclaim_settings (
    ho_code integer NOT NULL REFERENCES hospital,
    paramid text NOT NULL,
    paramvalue text,
    PRIMARY KEY (ho_code, paramid)
);
CREATE TABLE users (usc_code text PRIMARY KEY, usc_name text NOT NULL);
CREATE TABLE doctor (do_code text PRIMARY KEY, doc_name text NOT NULL);
CREATE TABLE patient (pt_no text PRIMARY KEY, patientname text NOT NULL);
-- Insurers (type I) and TPAs (type T).
CREATE TABLE payer (
    code text PRIMARY KEY,
    type char(1) NOT NULL CHECK (type IN ('I', 'T')),
    name text NOT NULL,
    add1 text, add2 text, phno text, emailid text,
    emailreq char(1) NOT NULL DEFAULT 'Y',
    eauth_flag char(1) NOT NULL DEFAULT 'N'
);
CREATE TABLE visit (
    vsc_slno text PRIMARY KEY,
    pt_no text NOT NULL REFERENCES patient,
    do_code text REFERENCES doctor,
    ip_no text,
    visit_date timestamp NOT NULL DEFAULT now(),
    eauth_id text
);
CREATE TABLE diagnosis (vsc_slno text NOT NULL REFERENCES visit, seq integer NOT NULL, icd_code text NOT NULL);
-- A procedure request to an insurer; inc_close is its current status.
CREATE TABLE proc_request (
    ins_slno serial PRIMARY KEY,
    pt_no text NOT NULL REFERENCES patient,
    vsc_slno text REFERENCES visit,
    ip_no text,
    ipop text NOT NULL DEFAULT 'OP',
    do_code text REFERENCES doctor,
    in_code text REFERENCES payer,
    tp_code text REFERENCES payer,
    poc_name text, poc_type char(1), ins_policyno text, ouc_desc text,
    ins_date date NOT NULL DEFAULT current_date,
    ins_priority char(1), scc_desc text,
    inc_close char(1) NOT NULL DEFAULT 'N'
);
-- One procedure of a request; inc_status S once sent.
CREATE TABLE proc_request_line (
    inc_slno serial PRIMARY KEY,
    ins_slno integer NOT NULL REFERENCES proc_request,
    sino integer NOT NULL,
    pd_code text NOT NULL, cpt_code text, pcc_desc text, pdc_alias text, pdc_desc text,
    prn_qty numeric NOT NULL DEFAULT 1, scn_oprate numeric NOT NULL DEFAULT 0,
    scn_discountper numeric NOT NULL DEFAULT 0, netamnt numeric NOT NULL DEFAULT 0,
    inc_status char(1) NOT NULL DEFAULT 'N',
    inc_remarks text, inc_usc_code text, inc_sentdate timestamp, inc_filepath text, inc_eauthid text
);
-- The request's query log: asks (ASK) and replies (REP).
CREATE TABLE query_log (
    iqc_slno serial PRIMARY KEY,
    ins_slno integer NOT NULL REFERENCES proc_request,
    iqc_reqtype char(1) NOT NULL DEFAULT 'R',
    iqc_status char(1),
    iqc_querytype char(1) NOT NULL DEFAULT 'I',
    type text NOT NULL,
    usc_code text,
    query text,
    filepath text,
    iqc_queryaskto char(1),
    iqc_module text,
    qdatetime timestamp NOT NULL DEFAULT now()
);
-- Claim (C) and approval (A) files of a request, kept on the FTP server.
CREATE TABLE request_file (
    idn_slno serial PRIMARY KEY,
    ins_slno integer NOT NULL REFERENCES proc_request,
    file_type char(1) NOT NULL CHECK (file_type IN ('A', 'C')),
    file_name text NOT NULL,
    idc_status char(1),
    iqc_slno integer REFERENCES query_log,
    removed boolean NOT NULL DEFAULT false
);
-- The e-authorization log of a visit.
CREATE TABLE ceed_log (
    cld_slno serial PRIMARY KEY,
    pt_no text, do_code text, vsc_slno text, usc_code text,
    clc_msg text,
    cld_edtdate timestamp NOT NULL DEFAULT now()
);
