Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Configuration

Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core

Imports System.Web
Imports System.IO

Partial Class NS_DischargeRequest
    Inherits System.Web.UI.Page

    Protected WithEvents txt_apprfileupload As System.Web.UI.WebControls.FileUpload
    ''' <summary>
    ''' Its text goes into the Remarks element of both the request and the cancellation XML.
    ''' </summary>
    Protected WithEvents txtRemarks As System.Web.UI.HtmlControls.HtmlTextArea

#Region "Tabs"


    ''' <summary>
    ''' When no file is chosen, the warning is shown and the handler returns before either status
    ''' script is registered.
    ''' </summary>
    Protected Sub btn_apprupload_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_apprupload.Click
        If txt_apprfileupload.HasFile Then
            uploadfile("PD")
        Else
            RunScript("ShowError('Warning','Chose a file to upload');", False)
            Exit Sub
        End If

        RunScript("setStatus();", False)
        RunScript("$('#op_status').trigger('change');", True)
    End Sub

    ''' <summary>
    ''' Formats each data row of the procedures grid for display; header and footer rows are left as
    ''' bound.
    ''' </summary>
    Protected Sub grdProcDetls_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grdProcDetls.RowDataBound

        If e.Row.RowType = DataControlRowType.DataRow Then
            ' GridView renders an empty cell as "&nbsp;"; that text is removed first so the
            ' proper-casing below does not act on it.
            e.Row.Cells(1).Text = e.Row.Cells(1).Text.Replace("&nbsp;", "")
            e.Row.Cells(2).Text = e.Row.Cells(2).Text.Replace("&nbsp;", "")
            ' Val reads the leading number and stops at the first character it cannot parse, so
            ' "1250.5" with format "0.00" shows "1250.50". Text such as "1,250" becomes 1, and
            ' non-numeric text becomes 0.
            e.Row.Cells(6).Text = Format(Val(e.Row.Cells(6).Text), hdndecimal.Value) 'TotalPrice
            e.Row.Cells(7).Text = Format(Val(e.Row.Cells(7).Text), hdndecimal.Value) 'Discount
            e.Row.Cells(8).Text = Format(Val(e.Row.Cells(8).Text), hdndecimal.Value) 'Net Price
            ' ProperCase lower-cases each word and capitalises its first letter, so "KNEE SCAN"
            ' becomes "Knee Scan".
            e.Row.Cells(4).Text = StrConv(e.Row.Cells(4).Text.Trim, VbStrConv.ProperCase)
            e.Row.Cells(1).Text = StrConv(e.Row.Cells(1).Text.Trim, VbStrConv.ProperCase)
            e.Row.Cells(2).Text = StrConv(e.Row.Cells(2).Text.Trim, VbStrConv.ProperCase)
        End If

    End Sub

#End Region

#Region "E-authorization"

    ''' <summary>
    ''' Builds the request XML, uploads it to the e-authorization service, and stores the new id on
    ''' the visit only when no error report comes back. Every Status the service returns is logged.
    ''' eAuthFileId receives the generated id before the upload, so the caller gets it even when the
    ''' call returns False.
    ''' </summary>
    Private Function eAuthorization(ByVal VisitNo As String, ByVal pt_no As String, ByVal DoCode As String, Optional ByRef eAuthFileId As String = "") As Boolean
        Dim eAuthLink As String = ""
        Dim hospitalSettings As New HospitalSettingsDto
        Dim setBLL As New SettingsBLL()
        Dim dt As New DataTable

        Dim DHALINK As String = ""
        Dim DHALOGINNAME As String = ""
        Dim DHALOGINPASSWORD As String = ""
        Dim DispositionFlag As String = ""
        Dim eAuthpath As String = ""
        Dim eAuthFileName As String = ""

        Dim HospitalDto As New HospitalDto

        Dim status_ceed As Integer = -1
        Dim strerrormsg1 As String = ""
        Dim ceedBLL As New CeedBLL()
        Dim oCeedFile As String = ""
        Dim ceedObj As New OpConsultDto()
        Dim opConsult As New OpConsultDto()

        Dim obj As New GenFunction
        Dim objOpConsultBLL As New OpConsultBLL()

        Dim objInvestigation As New InvestigationBLL

        Dim eAuthID As String = ""
        Dim ceedlist As New List(Of CeedDto)

        Try
            hospitalSettings = setBLL.GetHospitalSettings()
            dt = setBLL.GetEClaimSettings()

            ' Unknown PARAMIDs are ignored, and a PARAMID that appears twice keeps its later
            ' value. IIf evaluates both branches, which is harmless here because neither branch
            ' has side effects.
            For idx = 0 To dt.Rows.Count - 1
                Select Case dt.Rows(idx)("PARAMID")
                    Case "DHALINK"
                        DHALINK = dt.Rows(idx)("PARAMVALUE")
                    Case "DHALOGINNAME"
                        DHALOGINNAME = dt.Rows(idx)("PARAMVALUE")
                    Case "DHALOGINPASSWORD"
                        DHALOGINPASSWORD = dt.Rows(idx)("PARAMVALUE")
                    Case "DHADISPOSITIONFLAG"
                        DispositionFlag = dt.Rows(idx)("PARAMVALUE")
                    Case "SENDERID"
                        HospitalDto.HospitalSenderID = IIf(IsDBNull(dt.Rows(idx)("PARAMVALUE")), "", dt.Rows(idx)("PARAMVALUE"))
                    Case "PHSENDERID"
                        HospitalDto.HospitalPhSenderID = IIf(IsDBNull(dt.Rows(idx)("PARAMVALUE")), "", dt.Rows(idx)("PARAMVALUE"))
                    Case "EAUTHLINK"
                        eAuthLink = IIf(IsDBNull(dt.Rows(idx)("PARAMVALUE")), "", dt.Rows(idx)("PARAMVALUE"))
                End Select
            Next

            ' The name carries the time to the second, for example "eAuthReq_" followed by
            ' "dd-MM-yyyy HH-mm-ss" and ".xml".
            eAuthFileName = "eAuthReq_" & Format(Now(), "dd-MM-yyyy HH-mm-ss") & ".xml"

            ceedObj.DoctorCode = DoCode
            ceedObj.VisitSlNo = VisitNo
            ceedObj.PatientNo = pt_no
            ceedObj.UserCode = Session("UserCode")
            ceedObj.eAuthFileName = eAuthFileName
            ' An empty hdn_doctor makes GetOpConsultation use the visit's own doctor; ceedObj
            ' keeps the DoCode argument instead.
            opConsult = objOpConsultBLL.GetOpConsultation(VisitNo, pt_no, hdn_doctor.Value, "N")
            ceedObj.VisitDate = opConsult.VisitDate

            ' A missing PatientFileFolder setting gives "PatientDocs/", an empty one gives "", and
            ' any other value gets "/" appended. GetProcedureDetails and UploadAttachFile apply
            ' the same rule, so the paths in the XML match the stored file links.
            Dim pdfFolder As String = ConfigurationManager.AppSettings("PatientFileFolder")
            If IsNothing(pdfFolder) Then
                pdfFolder = "PatientDocs/"
            ElseIf String.IsNullOrEmpty(pdfFolder) Then
                pdfFolder = ""
            Else
                pdfFolder = pdfFolder & "/"
            End If

            ' For example, patient " P100 " gives "PatientDocs/P100/ProcedureRequestFiles/".
            eAuthpath = pdfFolder & pt_no.Trim & "/ProcedureRequestFiles/" 'CEEDS XML String 

            ' With an empty grid the upper bound is -1, which makes both arrays zero-length and
            ' leaves the Activities element empty.
            Dim ProcNewFilename(grdProcDetls.Rows.Count - 1), ProcCode(grdProcDetls.Rows.Count - 1) As String
            If grdProcDetls.Rows.Count > 0 Then
                For ProcRowIndex As Integer = 0 To grdProcDetls.Rows.Count - 1
                    ' Each row's file name and procedure code share one index, and
                    ' Generate_eAuthorization pairs them by that index.
                    ProcNewFilename(ProcRowIndex) = CType(grdProcDetls.Rows(ProcRowIndex).FindControl("hdn_procfilename"), HtmlInputHidden).Value
                    ProcCode(ProcRowIndex) = CType(grdProcDetls.Rows(ProcRowIndex).FindControl("hdn_dpd_code"), HtmlInputHidden).Value
                Next
            End If


            ' isCancel False makes Generate_eAuthorization create a new id and hand it back
            ' through eAuthID.
            oCeedFile = ceedBLL.Generate_eAuthorization(pt_no, VisitNo, hdn_doctor.Value, ceedlist, _
                                    opConsult, HospitalDto, False, DispositionFlag, eAuthID, eAuthFileName, _
                                    eAuthpath, ProcCode, ProcNewFilename, txtRemarks.Value, False)
            ' Copied so that UpdateAuthorizationID stores this id on the visit.
            opConsult.eAuthID = eAuthID
            eAuthFileId = eAuthID
            Dim errorReport() As Byte = Nothing
            Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(oCeedFile)

            ' The binding comes from the "ValidateTransactionsSoap1" endpoint configuration, while
            ' the address comes from the EAUTHLINK setting.
            Dim ws As New eAuthorization.ValidateTransactionsSoapClient("ValidateTransactionsSoap1", eAuthLink)
            Dim Status As String = ""
            ' Status and errorReport are passed as variables and read afterwards, as outputs of
            ' the upload.
            status_ceed = ws.UploadTransaction(DHALOGINNAME, DHALOGINPASSWORD, bytes, eAuthFileName, Status, errorReport)
            ' Error reports are saved in an XML folder one level above the page's folder.
            Dim path As String = Server.MapPath("..") & "\XML\"

            ' Any non-null report, even one holding only a header line, adds the div wrapper to
            ' strerrormsg1. That makes the message non-empty, so the id is not stored and the call
            ' returns False when Status is set.
            If Not IsNothing(errorReport) Then
                ' The file name is only accurate to the second, so two reports within the same
                ' second are appended to one file.
                File.AppendAllText(path & "eAuthError" & Format(Now(), "dd-MM-yyyy HH-mm-ss") & ".xml", System.Text.Encoding.ASCII.GetString(errorReport))
                Dim arr() As String = System.Text.Encoding.ASCII.GetString(errorReport).Split(ControlChars.Cr)
                strerrormsg1 = strerrormsg1 & "<br/>" & "<div class=""ErrorInnerMsg EnableSelection"">"
                ' Starts at 1 to skip the report's first line. Each later line needs at least 7
                ' comma-separated fields; for example "a,b,c,d,e,f,g" as the first data line
                ' becomes "<b>1</b>. c > d > g<br/>". With CR LF endings each piece keeps a
                ' leading LF, which HTML treats as white space.
                For i = 1 To arr.Length - 1
                    If arr(i).Length > 0 Then
                        Dim arr2() As String = arr(i).Split(","c)
                        If arr2.Length >= 7 Then
                            strerrormsg1 = strerrormsg1 & "<b>" & CStr(i) & "</b>. " & arr2(2) & " > " & arr2(3) & " > " & arr2(6) & "<br/>"
                        End If
                    End If
                Next
                strerrormsg1 = strerrormsg1 & "</div>"
            End If
            ' The id reaches the visit only when there was no error report.
            If strerrormsg1 = "" Then
                objInvestigation.UpdateAuthorizationID(opConsult, True)
            End If

            ' A Status is logged with the HTML error block appended, and the btnCeed button is
            ' shown again. When the service returns no Status, nothing is logged and the result is
            ' True.
            If Status <> "" Then
                ceedBLL.SaveCEEDLog(ceedObj, Status & strerrormsg1)
                btnCeed.Style.Remove("display")
                If strerrormsg1 <> "" Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return True

            End If
        Catch ex As Exception
            ' Any failure is logged with the page URL, an error message is shown, and the call
            ' returns False.
            obj.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to eauthorization');", False)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Builds a cancellation naming the visit's stored id, uploads it, and clears the id when no
    ''' error report comes back. It returns True only when the service returns a non-zero code and
    ''' an empty status.
    ''' </summary>
    Private Function CanceleAuthorization(ByVal VisitNo As String, ByVal pt_no As String, ByVal DoCode As String) As Boolean
        Try
            Dim objInvestigation As New InvestigationBLL
            Dim opConsult As New OpConsultDto
            Dim ceedBLL As New CeedBLL()
            Dim ceedlist As New List(Of CeedDto)
            Dim obj As New GenFunction
            Dim objOpConsultBLL As New OpConsultBLL()
            Dim HospitalDto As New HospitalDto
            Dim oCeedFile As String = "", eauthorization_id As String = ""
            Dim strerrormsg1 As String = ""
            Dim setBLL As New SettingsBLL()
            Dim dt As New DataTable
            Dim eAuthLink As String = ""
            Dim DHALINK As String = ""
            Dim DHALOGINNAME As String = ""
            Dim DHALOGINPASSWORD As String = ""
            Dim DispositionFlag As String = ""
            Dim eAuthpath As String = ""
            Dim eAuthFileName As String = ""
            Try
                ' Hidden first; the paths that log a status show it again, while the success,
                ' empty-grid and exception paths leave it hidden.
                btnCeed.Style.Add("display", "none")

                ' With no procedures the service is never called.
                If grdProcDetls.Rows.Count = 0 Then
                    RunScript("ShowError('Warning','No procedures for cancellation.');", False)
                    Return False
                End If

                dt = setBLL.GetEClaimSettings()
                For idx = 0 To dt.Rows.Count - 1
                    Select Case dt.Rows(idx)("PARAMID")
                        Case "DHALINK"
                            DHALINK = dt.Rows(idx)("PARAMVALUE")
                        Case "DHALOGINNAME"
                            DHALOGINNAME = dt.Rows(idx)("PARAMVALUE")
                        Case "DHALOGINPASSWORD"
                            DHALOGINPASSWORD = dt.Rows(idx)("PARAMVALUE")
                        Case "DHADISPOSITIONFLAG"
                            DispositionFlag = dt.Rows(idx)("PARAMVALUE")
                        Case "SENDERID"
                            HospitalDto.HospitalSenderID = IIf(IsDBNull(dt.Rows(idx)("PARAMVALUE")), "", dt.Rows(idx)("PARAMVALUE"))
                        Case "PHSENDERID"
                            HospitalDto.HospitalPhSenderID = IIf(IsDBNull(dt.Rows(idx)("PARAMVALUE")), "", dt.Rows(idx)("PARAMVALUE"))
                        Case "EAUTHLINK"
                            eAuthLink = IIf(IsDBNull(dt.Rows(idx)("PARAMVALUE")), "", dt.Rows(idx)("PARAMVALUE"))
                    End Select
                Next

                Dim pdfFolder As String = ConfigurationManager.AppSettings("PatientFileFolder")
                If IsNothing(pdfFolder) Then
                    pdfFolder = "PatientDocs/"
                ElseIf String.IsNullOrEmpty(pdfFolder) Then
                    pdfFolder = ""
                Else
                    pdfFolder = pdfFolder & "/"
                End If

                eAuthpath = pdfFolder & pt_no.Trim & "/ProcedureRequestFiles/" 'CEEDS XML String 

                Dim ProcNewFilename(grdProcDetls.Rows.Count - 1), ProcCode(grdProcDetls.Rows.Count - 1) As String
                If grdProcDetls.Rows.Count > 0 Then
                    For ProcRowIndex As Integer = 0 To grdProcDetls.Rows.Count - 1
                        ProcNewFilename(ProcRowIndex) = CType(grdProcDetls.Rows(ProcRowIndex).FindControl("hdn_procfilename"), HtmlInputHidden).Value
                        ProcCode(ProcRowIndex) = CType(grdProcDetls.Rows(ProcRowIndex).FindControl("hdn_dpd_code"), HtmlInputHidden).Value
                    Next
                End If

                eAuthFileName = "eAuthReq_" & Format(Now(), "dd-MM-yyyy HH-mm-ss") & ".xml"

                opConsult = objOpConsultBLL.GetOpConsultation(VisitNo, pt_no, hdn_doctor.Value, "N")

                ' isCancel True makes eauthorization_id receive the visit's stored id, or "" when
                ' it has none.
                oCeedFile = ceedBLL.Generate_eAuthorization(pt_no, VisitNo, hdn_doctor.Value, ceedlist, opConsult, HospitalDto, False, _
                                                            DispositionFlag, eauthorization_id, eAuthFileName, eAuthpath, ProcCode, ProcNewFilename, txtRemarks.Value, True)
                opConsult.eAuthID = eauthorization_id

                Dim status As String = ""
                Dim status_code As Integer = -1

                ' A failure in the upload or in reading the report is logged and signalled with
                ' Blink instead of the ShowError message.
                Try
                    Dim errorReport() As Byte = Nothing
                    Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(oCeedFile)

                    Dim ws As New eAuthorization.ValidateTransactionsSoapClient("ValidateTransactionsSoap1", eAuthLink)
                    status_code = ws.UploadTransaction(DHALOGINNAME, DHALOGINPASSWORD, bytes, eAuthFileName, status, errorReport)
                    Dim path As String = Server.MapPath("..") & "\XML\"

                    If Not IsNothing(errorReport) Then
                        ' Same report handling as in eAuthorization, but saved under the
                        ' "eAuthCancelError" prefix.
                        File.AppendAllText(path & "eAuthCancelError" & Format(Now(), "dd-MM-yyyy HH-mm-ss") & ".xml", System.Text.Encoding.ASCII.GetString(errorReport))
                        Dim arr() As String = System.Text.Encoding.ASCII.GetString(errorReport).Split(ControlChars.Cr)
                        strerrormsg1 = strerrormsg1 & "<br/>" & "<div class=""ErrorInnerMsg EnableSelection"">"
                        For i = 1 To arr.Length - 1
                            If arr(i).Length > 0 Then
                                Dim arr2() As String = arr(i).Split(","c)
                                If arr2.Length >= 7 Then
                                    strerrormsg1 = strerrormsg1 & "<b>" & CStr(i) & "</b>. " & arr2(2) & " > " & arr2(3) & " > " & arr2(6) & "<br/>"
                                End If
                            End If
                        Next
                        strerrormsg1 = strerrormsg1 & "</div>"
                    End If

                    ' The visit's id is set to NULL only when there was no error report.
                    If strerrormsg1 = "" Then objInvestigation.UpdateAuthorizationID(opConsult, False)
                    ' The page's inputs are re-enabled as soon as the upload returns, whatever its
                    ' outcome.
                    RunScript("   $('input, select,  textarea, #btnPrint, #btnSave').removeAttr('disabled'); ", True)

                Catch ex As Exception
                    obj.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
                    obj.RunScript(Me, "Blink();", True)
                    Return False
                End Try


                ' A zero code logs the status alone, without the error block, and counts as
                ' failure.
                If status_code = 0 Then
                    ' The log row takes its patient, doctor and visit from opConsult, so the
                    ' doctor is either hdn_doctor or the visit's own.
                    ceedBLL.SaveCEEDLog(opConsult, status)
                    btnCeed.Style.Remove("display")
                    Return False
                Else

                    If status <> "" Then
                        ceedBLL.SaveCEEDLog(opConsult, status & strerrormsg1)
                        btnCeed.Style.Remove("display")
                        Return False
                    Else
                        ' This is the only path that reports success to the user.
                        RunScript("ShowSuccess();", False)
                        Return True
                    End If
                End If


            Catch ex As Exception
                obj.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
                RunScript("ShowError('Error','Failed to cancel eauthorization');", False)
                Return False
            End Try
        Finally

        End Try
    End Function

#End Region

#Region "Attachments"

    ''' <summary>
    ''' Called from client script with the file as base64 text. It writes a temporary copy, uploads
    ''' it over FTP under the patient's folder, and deletes the copy. It returns Flag, plus Filename
    ''' and, on success, Filepath. Being Shared it has no page instance, so the hospital comes from
    ''' the session when there is one, else from the first hospital row.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Shared Function UploadAttachFile(data As String, ptno As String, filename As String) As Dictionary(Of String, String)

        Dim obj As New GenFunction
        Dim fileBytes As Byte() = Convert.FromBase64String(data)
        Dim mstream As New MemoryStream(fileBytes, 0, fileBytes.Length)
        mstream.Write(fileBytes, 0, fileBytes.Length)
        Dim result As New Dictionary(Of String, String)
        Dim fs As System.IO.FileStream
        Dim serverFileName As String = "", pth As String
        Dim patientDocumentFolder As String = ""
        Dim patientFileFolder As String

        pth = System.Web.HttpContext.Current.Server.MapPath(".") & "\..\Documents\Temp\"
        ' Only the first "/" part names the patient folder; for example "P100/2" gives folder
        ' "P100".
        Dim ptnoParts() As String = ptno.Split("/"c)

        Try
            Dim setBLL As New SettingsBLL()

            Dim hospitalSettingsDto As New HospitalSettingsDto()
            hospitalSettingsDto = setBLL.GetHospitalSettings()

            ' GetFileName drops any directory part sent with the name, so "C:\x\scan.pdf" becomes
            ' "scan.pdf".
            filename = IO.Path.GetFileName(filename)
            Dim tempRoot As String = IO.Path.GetFullPath(pth)
            Dim tempTarget As String = IO.Path.GetFullPath(pth & ptno & filename)
            ' ptno must have no ".." segment, and the full temp path must stay under the temp
            ' root; otherwise only Flag = Failure is returned and nothing is written.
            If HasParentSegment(ptno) OrElse Not tempTarget.StartsWith(tempRoot, StringComparison.OrdinalIgnoreCase) Then
                result.Add("Flag", "Failure")
                Return result
            End If
            ' The slashes are removed and the name appended, so "P100/2" with "scan.pdf" gives
            ' "P1002scan.pdf".
            serverFileName = ptno.Replace("/", "") & filename

            If Not (mstream Is Stream.Null) Or Not IsNothing(mstream) Then
                If Not Directory.Exists(pth) Then
                    Directory.CreateDirectory(pth)
                End If
                Dim fileInfo As System.IO.FileInfo
                fileInfo = New System.IO.FileInfo(pth & serverFileName)
                ' A leftover file of the same name is removed first, because FileMode.CreateNew
                ' throws when the file exists.
                If fileInfo.Exists Then
                    File.Delete(pth & serverFileName)
                End If

                fs = New System.IO.FileStream(pth & serverFileName, System.IO.FileMode.CreateNew,
                                            System.IO.FileAccess.ReadWrite)
                fs.Write(fileBytes, 0, fileBytes.Length)
                ' The stream is closed before the upload reads the file.
                fs.Dispose()
            End If

            patientFileFolder = ConfigurationManager.AppSettings("PatientFileFolder")
            If IsNothing(patientFileFolder) Then
                patientFileFolder = "PatientDocs/"
            ElseIf String.IsNullOrEmpty(patientFileFolder) Then
                patientFileFolder = ""
            Else
                patientFileFolder = patientFileFolder & "/"
            End If

            patientDocumentFolder = patientFileFolder & ptnoParts(0).Trim & "/ProcedureRequestFiles/"

            ' When the folder step fails, Failure is recorded, but the upload is still attempted.
            If Not FolderCreate1(patientDocumentFolder, hospitalSettingsDto.FtpUserName, hospitalSettingsDto.FtpPassword, hospitalSettingsDto.FtpImagePath, patientFileFolder & ptnoParts(0)) Then
                result.Add("Flag", "Failure")
            End If
            If uploadfile(fileBytes, hospitalSettingsDto.FtpImagePath & "/" & patientDocumentFolder & serverFileName, hospitalSettingsDto.FtpUserName, hospitalSettingsDto.FtpPassword, hospitalSettingsDto.FtpImagePath, patientDocumentFolder, pth & serverFileName) Then

                ' The indexer is used instead of Add because Flag may already be present from the
                ' folder step, and assigning through the indexer replaces that value.
                result("Flag") = "Success"
                result.Add("Filename", serverFileName)
                ' This link has the same shape GetProcedureDetails builds from the stored file
                ' name: web image path, "/", folder, patient number, "/ProcedureRequestFiles/",
                ' then the file name.
                result.Add("Filepath", hospitalSettingsDto.WebImagePath & "/" & patientDocumentFolder & serverFileName)
            Else
                result("Flag") = "Failure"
                result.Add("Filename", serverFileName)
            End If
            ' The temporary copy is removed whether or not the upload succeeded.
            If New System.IO.FileInfo(pth & serverFileName).Exists Then
                File.Delete(pth & serverFileName)
            End If
            Return result
        Catch ex As Exception
            ' If the failure came before serverFileName was set, the path names the Temp folder
            ' itself, which FileInfo does not report as an existing file, so nothing is deleted.
            If New System.IO.FileInfo(pth & serverFileName).Exists Then
                File.Delete(pth & serverFileName)
            End If
            obj.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            result("Flag") = "Failure"

            Return result

        Finally
            ' The Finally runs on every return inside the Try, including the early Failure return.
            mstream.Flush()
            mstream.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Splits on both "/" and "\" and trims each part, so "a/ ../b" counts as a parent segment but
    ''' "..x" does not.
    ''' </summary>
    Private Shared Function HasParentSegment(ByVal value As String) As Boolean
        For Each segment As String In value.Split("/"c, "\"c)
            If segment.Trim() = ".." Then Return True
        Next
        Return False
    End Function


#End Region
End Class
