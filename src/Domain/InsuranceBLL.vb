Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>Procedure requests to insurers: their header, procedures, files and query log.</summary>
    Public Class InsuranceBLL
        Private ReadOnly db As New ClassDbFunctions

        ''' <summary>The hospital's amount format, for Format(Val(x), format).</summary>
        Public Function FormatDecimal() As String
            Return db.ExecuteScalar("SELECT h.decimal_format FROM " & HospitalRow, HospitalCode()).ToString()
        End Function

        ''' <summary>One row, first column HOC_WEB_IMAGEPATH: the web address of the uploaded files.</summary>
        Public Function Getweblink() As DataTable
            Return db.GetDataTable("SELECT h.hoc_web_imagepath FROM " & HospitalRow, HospitalCode())
        End Function

        ''' <summary>The request's header, one row per approval file that is not removed.</summary>
        Public Function GetInsuranceDetailsByProcedureId(ByVal slno As String, ByVal s1 As String, ByVal s2 As String) As DataTable
            Return db.GetDataTable("SELECT r.in_code, r.tp_code, r.ipop, r.do_code, r.vsc_slno, r.vsc_slno AS vscslno, r.pt_no, r.ip_no," &
                " p.patientname, d.doc_name, i.name AS inc_desc, t.name AS tpa_name, r.poc_name, r.poc_type, r.ins_policyno, r.ouc_desc," &
                " to_char(r.ins_date, 'DD/MM/YYYY') AS ins_date, r.ins_priority, r.scc_desc, r.inc_close," &
                " (SELECT c.file_name FROM request_file c WHERE c.ins_slno = r.ins_slno AND c.file_type = 'C' AND NOT c.removed ORDER BY c.idn_slno DESC LIMIT 1) AS sfilepath," &
                " a.file_name AS apprfilepath, a.iqc_slno, a.idn_slno AS idn_sequence, a.iqc_slno AS idn_querysequence, a.idc_status" &
                " FROM proc_request r JOIN patient p ON p.pt_no = r.pt_no LEFT JOIN doctor d ON d.do_code = r.do_code" &
                " LEFT JOIN payer i ON i.code = r.in_code LEFT JOIN payer t ON t.code = r.tp_code" &
                " LEFT JOIN request_file a ON a.ins_slno = r.ins_slno AND a.file_type = 'A' AND NOT a.removed" &
                " WHERE r.ins_slno = @p0::integer ORDER BY a.idn_slno", slno)
        End Function

        ''' <summary>The request's claim files that are not removed.</summary>
        Public Function GetInsuranceClaimfiles(ByVal slno As String, ByVal ptno As Object, ByVal folder As String, ByVal ipop As String) As DataTable
            Return db.GetDataTable("SELECT file_name AS sfilepath, iqc_slno AS inc_slno, idn_slno AS pdnslno FROM request_file" &
                " WHERE ins_slno = @p0::integer AND file_type = 'C' AND NOT removed ORDER BY idn_slno", slno)
        End Function

        ''' <summary>The request's procedures, with the web address of each one's attachment.</summary>
        Public Function GetProcedureDetails(ByVal slno As String, ByVal s1 As String, ByVal s2 As String) As DataTable
            Dim folder As String = ConfigurationManager.AppSettings("PatientFileFolder")
            folder = If(folder Is Nothing, "PatientDocs/", If(folder = "", "", folder & "/"))
            Return db.GetDataTable("SELECT l.sino, l.cpt_code, l.pcc_desc, l.pdc_alias, l.pdc_desc, l.prn_qty, l.scn_oprate, l.scn_discountper, l.netamnt," &
                " l.inc_slno, l.pd_code, CASE WHEN COALESCE(l.inc_filepath, '') = '' THEN '' ELSE h.hoc_web_imagepath || '/' || @p2 || r.pt_no || '/ProcedureRequestFiles/' || l.inc_filepath END AS inc_filepath" &
                " FROM proc_request_line l JOIN proc_request r ON r.ins_slno = l.ins_slno, " & HospitalRow &
                " WHERE l.ins_slno = @p1::integer ORDER BY l.sino", HospitalCode(), slno, folder)
        End Function

        ''' <summary>The visit's diagnoses (Icd_Code).</summary>
        Public Function GetDiagnosisDetails(ByVal docode As String, ByVal slno As String, ByVal ipop As String, ByVal patno As String, ByVal s1 As String) As DataTable
            Return db.GetDataTable("SELECT icd_code FROM diagnosis WHERE vsc_slno = @p0 ORDER BY seq", slno)
        End Function

        ''' <summary>The request's query log in time order.</summary>
        Public Function GetQueryData(ByVal slno As String, ByVal reqType As String, ByVal s1 As String) As DataTable
            Return db.GetDataTable("SELECT to_char(q.qdatetime, 'DD/MM/YYYY') AS qdate, q.qdatetime, q.iqc_querytype, q.type, u.usc_name, q.query, q.filepath, q.iqc_queryaskto" &
                " FROM query_log q LEFT JOIN users u ON u.usc_code = q.usc_code WHERE q.ins_slno = @p0::integer AND q.iqc_reqtype = @p1" &
                " ORDER BY q.qdatetime, q.iqc_slno", slno, reqType)
        End Function

        ''' <summary>
        ''' Adds a query-log row by the signed-in user (a reply for status E, else an ask) with the
        ''' "~"-separated claim and approval files, keeps the files, and sets the request's status.
        ''' </summary>
        Public Function SaveQueryLog(ByVal slno As String, ByVal reqType As String, ByVal status As String, ByVal query As String, ByVal doctor As String,
                                     ByVal patientNo As String, ByVal askTo As String, ByVal claimItems As Object, ByVal patType As String,
                                     ByVal visitOrIpNo As String, ByVal moduleName As String, ByVal apprItems As Object) As Boolean
            Dim claims() As String = Convert.ToString(claimItems).Split({"~"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim approvals() As String = Convert.ToString(apprItems).Split({"~"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim files As String = String.Join(",", claims.Concat(approvals))
            Dim iqcSlno As Object = db.ExecuteScalar("INSERT INTO query_log (ins_slno, iqc_reqtype, iqc_status, type, usc_code, query, filepath, iqc_queryaskto, iqc_module)" &
                " VALUES (@p0::integer, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8) RETURNING iqc_slno",
                slno, reqType, status, If(status = "E", "REP", "ASK"), HttpContext.Current.Session("UserCode"), query, If(files = "", Nothing, files), askTo, moduleName)
            For Each file As String In claims
                db.Execute("INSERT INTO request_file (ins_slno, file_type, file_name, idc_status, iqc_slno) VALUES (@p0::integer, 'C', @p1, @p2, @p3)", slno, file, status, iqcSlno)
            Next
            For Each file As String In approvals
                db.Execute("INSERT INTO request_file (ins_slno, file_type, file_name, idc_status, iqc_slno) VALUES (@p0::integer, 'A', @p1, @p2, @p3)", slno, file, status, iqcSlno)
            Next
            Return db.Execute("UPDATE proc_request SET inc_close = @p1 WHERE ins_slno = @p0::integer", slno, status) = 1
        End Function

        ''' <summary>
        ''' Records one procedure line as sent (status S) with the remarks as typed (the page hands them with quotes doubled), the user, the time, its
        ''' attachment and the e-authorization id; the first line sent sets the request's status.
        ''' </summary>
        Public Function SendProcedureRequest(ByVal incSlno As String, ByVal remarks As String, ByVal userCode As Object, ByVal claimItems As Object,
                                             ByVal patType As String, ByVal visitOrIpNo As String, ByVal doctor As String, ByVal procFile As String,
                                             ByVal eAuthId As String, ByVal notFirstRow As Boolean) As Boolean
            If Not notFirstRow Then
                db.Execute("UPDATE proc_request SET inc_close = 'S' WHERE ins_slno = (SELECT ins_slno FROM proc_request_line WHERE inc_slno = @p0::integer)", incSlno)
            End If
            Return db.Execute("UPDATE proc_request_line SET inc_status = 'S', inc_remarks = @p1, inc_usc_code = @p2, inc_sentdate = now()," &
                " inc_filepath = COALESCE(NULLIF(@p3, ''), inc_filepath), inc_eauthid = NULLIF(@p4, '') WHERE inc_slno = @p0::integer",
                incSlno, remarks.Replace("''", "'"), userCode, procFile, eAuthId) = 1
        End Function

        ''' <summary>Whether e-authorization applies to the hospital, the insurer and the TPA.</summary>
        Public Function EauthFlag(ByVal hoCode As Object, ByVal inCode As String, ByVal tpaCode As String) As InsEAuthorsation
            Dim row As DataRow = db.GetDataTable("SELECT (SELECT eauth_flag FROM hospital WHERE ho_code = @p0::integer) AS clinic," &
                " (SELECT eauth_flag FROM payer WHERE code = @p1) AS insurer, (SELECT eauth_flag FROM payer WHERE code = @p2) AS tpa", hoCode, inCode, tpaCode).Rows(0)
            Return New InsEAuthorsation With {.ClinicFlag = If(IsDBNull(row("clinic")), "N", row("clinic")),
                .InsuranceFlag = If(IsDBNull(row("insurer")), "N", row("insurer")), .TPAFlag = If(IsDBNull(row("tpa")), "N", row("tpa"))}
        End Function

        ''' <summary>The contact rows of the insurer or TPA of that name: TYPE (I/T), NAME, ADD1, ADD2, PHNO, EMAILID, EMAILREQ.</summary>
        Public Function GetInsurancebyname(ByVal name As String) As DataTable
            Return db.GetDataTable("SELECT type, name, add1, add2, phno, emailid, emailreq FROM payer WHERE name = @p0 ORDER BY code", name)
        End Function

        ''' <summary>Marks an approval (A) or claim (C) file of the request as removed.</summary>
        Public Function SaveFilePath(ByVal fileSlno As String, ByVal reqType As String, ByVal patType As String, ByVal visitOrPatient As String,
                                     ByVal fileType As String, ByVal flag As String, ByVal qseq As String) As Boolean
            Return db.Execute("UPDATE request_file SET removed = true WHERE idn_slno = @p0::integer AND file_type = @p1", fileSlno, fileType) = 1
        End Function
    End Class
End Namespace
