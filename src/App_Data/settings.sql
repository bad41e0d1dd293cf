-- The hospital's settings row and e-claim settings, pointing at this machine's services.
INSERT INTO hospital (ho_code, hospitalname, hospitaladdress1, hospitaladdress2, hospitaladdress3, hospitaladdress4,
    mailserverip, smtpport, flashmail, mailidpwd, sslenable,
    hoc_web_imagepath, ftp_imagepath, ftp_username, ftp_password, decimal_format, eauth_flag)
VALUES (1, 'City Hospital', 'PO Box 100', 'Main Road', ' Block A', 'Dubai',
    '127.0.0.1', 2525, 'procedures@hospital.test', '', '0',
    'http://127.0.0.1:8080/files', 'ftp://127.0.0.1:2121', 'ftpuser', 'ftppass', '#,##0.00', 'N');
INSERT INTO eclaim_settings (ho_code, paramid, paramvalue) VALUES
    (1, 'DHALINK', 'http://127.0.0.1:8080/eauth/ValidateTransactions.asmx'),
    (1, 'DHALOGINNAME', 'hospital'),
    (1, 'DHALOGINPASSWORD', 'secret'),
    (1, 'DHADISPOSITIONFLAG', 'TEST'),
    (1, 'SENDERID', 'H001'),
    (1, 'PHSENDERID', 'PH001'),
    (1, 'EAUTHLINK', 'http://127.0.0.1:8080/eauth/ValidateTransactions.asmx');
