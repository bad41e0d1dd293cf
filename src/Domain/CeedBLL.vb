Imports System.Globalization
Imports System.Xml.Linq
Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>The e-authorization of a visit: its request or cancellation XML, and its log (table ceed_log).</summary>
    Public Class CeedBLL

        ''' <summary>The visit's e-authorization log in time order: CLD_EDTDATE, CLC_MSG.</summary>
        Public Function LoadResponse(ByVal ptno As String, ByVal doCode As String, ByVal visitNo As String) As DataTable
            ' The aliases are quoted because PostgreSQL folds unquoted names to lower case; the
            ' quotes keep the DataTable columns upper case. cld_slno orders log rows that share
            ' the same cld_edtdate.
            Dim db As New ClassDbFunctions
            Return db.GetDataTable("SELECT cld_edtdate AS ""CLD_EDTDATE"", clc_msg AS ""CLC_MSG"" FROM ceed_log" &
                                   " WHERE pt_no = @p0 AND vsc_slno = @p1 ORDER BY cld_edtdate, cld_slno", ptno, visitNo)
        End Function

        ''' <summary>Adds a message to the visit's e-authorization log, by the signed-in user.</summary>
        Public Sub SaveCEEDLog(ByVal dto As OpConsultDto, ByVal message As String)
            ' The statement does not supply cld_edtdate, so the table's default gives its value,
            ' and LoadResponse sorts by it. The user is read from the session, so a request
            ' without HttpContext.Current fails here.
            Call New ClassDbFunctions().Execute("INSERT INTO ceed_log (pt_no, do_code, vsc_slno, usc_code, clc_msg) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                                dto.PatientNo, dto.DoctorCode, dto.VisitSlNo, HttpContext.Current.Session("UserCode"), message)
        End Sub

        ''' <summary>
        ''' The XML of the visit's e-authorization request, or with isCancel its cancellation. A request
        ''' gets a new authorization id; a cancellation names the visit's stored one. Either is given
        ''' back through eAuthId.
        ''' </summary>
        Public Function Generate_eAuthorization(ByVal ptNo As String, ByVal visitNo As String, ByVal doctor As String,
                                                ByVal ceedList As List(Of CeedDto), ByVal dto As OpConsultDto,
                                                ByVal hospital As HospitalDto, ByVal flag As Boolean,
                                                ByVal dispositionFlag As String, ByRef eAuthId As String,
                                                ByVal fileName As String, ByVal path As String,
                                                ByVal procCodes() As String, ByVal procFiles() As String,
                                                ByVal remarks As String, ByVal isCancel As Boolean) As String
            ' Each call on db opens and closes its own connection, so the reads below do not share
            ' one transaction.
            Dim db As New ClassDbFunctions
            ' The invariant culture keeps "." as the decimal point and Gregorian digits in every
            ' date and amount, whatever the server's culture.
            Dim inv As CultureInfo = CultureInfo.InvariantCulture

            ' A cancellation reuses the visit's stored id. If the visit has no row or a NULL id,
            ' Convert.ToString gives "" and the AuthID element is empty.
            If isCancel Then
                eAuthId = Convert.ToString(db.ExecuteScalar("SELECT eauth_id FROM visit WHERE vsc_slno = @p0", visitNo))
            Else
                ' Builds "EA-", then 14 digits of yyyyMMddHHmmss, a hyphen, and the first 8 of the
                ' 32 hex digits of a GUID in "N" form, upper-cased. The result is always 26
                ' characters.
                eAuthId = "EA-" & Now.ToString("yyyyMMddHHmmss", inv) & "-" & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant()
            End If

            ' The visit's latest request: payer and policy, and its procedure lines.
            Dim request As DataTable = db.GetDataTable("SELECT r.ins_slno, r.in_code, r.ins_policyno FROM proc_request r" &
                                                       " WHERE r.vsc_slno = @p0 ORDER BY r.ins_slno DESC LIMIT 1", visitNo)
            ' With no request row these defaults remain: insSlno Nothing binds as NULL in the line
            ' lookup, so no activity gets Quantity or Net, and Payer and PolicyNo are written
            ' empty.
            Dim insSlno As Object = Nothing, payer As String = "", policyNo As String = ""
            If request.Rows.Count > 0 Then
                insSlno = request.Rows(0)("ins_slno")
                payer = Convert.ToString(request.Rows(0)("in_code"))
                policyNo = Convert.ToString(request.Rows(0)("ins_policyno"))
            End If
            ' A missing patient or doctor row gives Nothing, which Convert.ToString turns into an
            ' empty Name element.
            Dim patientName As String = Convert.ToString(db.ExecuteScalar("SELECT patientname FROM patient WHERE pt_no = @p0", ptNo))
            Dim doctorName As String = Convert.ToString(db.ExecuteScalar("SELECT doc_name FROM doctor WHERE do_code = @p0", doctor))

            Dim diagnoses As New XElement("Diagnoses")
            ' Each icd_code becomes one Diagnosis element in seq order; a visit with no diagnoses
            ' still gets an empty Diagnoses element.
            For Each row As DataRow In db.GetDataTable("SELECT icd_code FROM diagnosis WHERE vsc_slno = @p0 ORDER BY seq", visitNo).Rows
                diagnoses.Add(New XElement("Diagnosis", row("icd_code")))
            Next

            Dim activities As New XElement("Activities")
            If procCodes IsNot Nothing Then
                For index As Integer = 0 To procCodes.Length - 1
                    Dim activity As New XElement("Activity", New XElement("Code", procCodes(index)))
                    ' Takes the lowest-sino line of that code in the chosen request, so a code
                    ' that appears twice in procCodes repeats the same quantity and net.
                    Dim line As DataTable = db.GetDataTable("SELECT prn_qty, netamnt FROM proc_request_line WHERE ins_slno = @p0 AND pd_code = @p1 ORDER BY sino LIMIT 1",
                                                            insSlno, procCodes(index))
                    If line.Rows.Count > 0 Then
                        ' For example, prn_qty 2.5 gives "2.5" and 3 gives "3", while netamnt 12.5
                        ' gives "12.50".
                        activity.Add(New XElement("Quantity", CDec(line.Rows(0)("prn_qty")).ToString("0.##", inv)),
                                     New XElement("Net", CDec(line.Rows(0)("netamnt")).ToString("0.00", inv)))
                    End If
                    ' procFiles is paired with procCodes by index and may be shorter. For example,
                    ' path "PatientDocs/P100/ProcedureRequestFiles/" with file "P100scan.pdf"
                    ' gives that full relative path.
                    If procFiles IsNot Nothing AndAlso index < procFiles.Length AndAlso Not String.IsNullOrEmpty(procFiles(index)) Then
                        activity.Add(New XElement("File", path & procFiles(index)))
                    End If
                    activities.Add(activity)
                Next
            End If

            ' The declaration object is kept on the document only so it can be read back when the
            ' text is returned.
            Dim document As New XDocument(New XDeclaration("1.0", "utf-8", Nothing),
                New XElement("EAuthFile",
                    New XElement("Header",
                        New XElement("Sender", hospital.HospitalSenderID),
                        New XElement("Payer", payer),
                        New XElement("Created", Now.ToString("yyyy-MM-ddTHH:mm:ss", inv)),
                        New XElement("Disposition", dispositionFlag)),
                    New XElement("Authorization",
                        New XElement("Kind", If(isCancel, "Cancellation", "Request")),
                        New XElement("AuthID", eAuthId),
                        New XElement("Patient",
                            New XElement("Number", ptNo),
                            New XElement("Name", patientName),
                            New XElement("PolicyNo", policyNo)),
                        New XElement("Clinician",
                            New XElement("Code", doctor),
                            New XElement("Name", doctorName)),
                        New XElement("VisitNo", visitNo),
                        New XElement("VisitDate", dto.VisitDate.ToString("yyyy-MM-ddTHH:mm:ss", inv)),
                        diagnoses,
                        activities,
                        New XElement("Remarks", remarks))))
            ' XDocument.ToString leaves out the declaration, so it is written first, as <?xml
            ' version="1.0" encoding="utf-8"?>, followed by a CR LF and the indented XML.
            Return document.Declaration.ToString() & vbCrLf & document.ToString()
        End Function
    End Class
End Namespace
