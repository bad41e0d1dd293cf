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
    Protected WithEvents txtRemarks As System.Web.UI.HtmlControls.HtmlTextArea

#Region "Tabs"


    Protected Sub btn_apprupload_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_apprupload.Click
        Dim ty As String = "PD"

        If txt_apprfileupload.HasFile Then
            uploadfile(ty)
        Else
            RunScript("ShowError('Warning','Chose a file to upload');", False)
            Exit Sub
        End If

        RunScript("setStatus();", False)
        RunScript("$('#op_status').trigger('change');", True)
    End Sub

    Protected Sub grdProcDetls_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grdProcDetls.RowDataBound

        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Cells(1).Text = e.Row.Cells(1).Text.Replace("&nbsp;", "")
            e.Row.Cells(2).Text = e.Row.Cells(2).Text.Replace("&nbsp;", "")
            e.Row.Cells(6).Text = Format(Val(e.Row.Cells(6).Text), hdndecimal.Value) 'TotalPrice
            e.Row.Cells(7).Text = Format(Val(e.Row.Cells(7).Text), hdndecimal.Value) 'Discount
            e.Row.Cells(8).Text = Format(Val(e.Row.Cells(8).Text), hdndecimal.Value) 'Net Price
            Dim deptcode As String = e.Row.Cells(4).Text.Trim
            e.Row.Cells(4).Text = StrConv(e.Row.Cells(4).Text.Trim, VbStrConv.ProperCase)
            e.Row.Cells(1).Text = StrConv(e.Row.Cells(1).Text.Trim, VbStrConv.ProperCase)
            e.Row.Cells(2).Text = StrConv(e.Row.Cells(2).Text.Trim, VbStrConv.ProperCase)
        End If

    End Sub

#End Region

#Region "E-authorization"

    Private Function eAuthorization(ByVal VisitNo As String, ByVal pt_no As String, ByVal DoCode As String, Optional ByRef eAuthFileId As String = "") As Boolean
        Dim pMsg As String = ""
        Dim hasErrors As Boolean = False
        Dim EclaimDoctors As New HospitalSettingsDto
        Dim setBLL As New SettingsBLL()
        Dim dt As New DataTable
        Dim setBLL1 As New SettingsBLL()
        Dim panBLL As New InsuranceBLL

        Dim Nw_DHALINK As String = ""
        Dim hasError As Boolean = False
        Dim NW_SENDERID As String = ""
        Dim Nw_PHSENDERID As String = ""
        Dim DHALOGINNAME As String = ""
        Dim DHALOGINPASSWORD As String = ""
        Dim Dispostionflag As String = ""
        Dim eAuthpath As String = ""
        Dim eAuthPathFolder As String = ""
        Dim eAuthFileName As String = ""
        Dim eAuthreqFile As String = ""

        Dim HospitalDto As New HospitalDto
        Dim HospitalBLLObj As New HospitalBLL

        Dim InvestBLLObj As New InvestigationBLL
        Dim eauthorization_id As String = ""
        Dim status_ceed As Integer = -1
        Dim updRelID As Integer
        Dim pt_name As String = ""
        Dim strerrormsg1 As String = ""
        Dim ceedBLL As New CeedBLL()
        Dim uploadEAuthGuid As String = ""
        Dim oCeedFile As String = ""
        Dim MrNo As String = ""
        Dim ceedObj As New OpConsultDto()
        Dim ceedObj_copy As New OpConsultDto()

        Dim obj As New GenFunction
        Dim objOpConsult As New OpConsultBLL()

        Dim result_status As Integer = -1
        Dim objInvestigation As New InvestigationBLL

        Dim eAuthID As String = ""
        Dim ceedlist As New List(Of CeedDto)

        Dim PatientCode As String = "0"

        Try
            EclaimDoctors = setBLL.GetHospitalSettings()
            dt = setBLL1.GetEClaimSettings()

            For idx = 0 To dt.Rows.Count - 1
                Select Case dt.Rows(idx)("PARAMID")
                    Case "DHALINK"
                        Nw_DHALINK = dt.Rows(idx)("PARAMVALUE")
                    Case "DHALOGINNAME"
                        DHALOGINNAME = dt.Rows(idx)("PARAMVALUE")
                    Case "DHALOGINPASSWORD"
                        DHALOGINPASSWORD = dt.Rows(idx)("PARAMVALUE")
                    Case "DHADISPOSITIONFLAG"
                        Dispostionflag = dt.Rows(idx)("PARAMVALUE")
                    Case "SENDERID"
                        HospitalDto.HospitalSenderID = IIf(IsDBNull(dt.Rows(idx)("PARAMVALUE")), "", dt.Rows(idx)("PARAMVALUE"))
                    Case "PHSENDERID"
                        HospitalDto.HospitalPhSenderID = IIf(IsDBNull(dt.Rows(idx)("PARAMVALUE")), "", dt.Rows(idx)("PARAMVALUE"))
                    Case "EAUTHLINK"
                        pMsg = IIf(IsDBNull(dt.Rows(idx)("PARAMVALUE")), "", dt.Rows(idx)("PARAMVALUE"))
                End Select
            Next

            eAuthFileName = "eAuthReq_" & Format(Now(), "dd-MM-yyyy HH-mm-ss") & ".xml"
            eAuthreqFile = eAuthFileName

            ceedObj.DoctorCode = DoCode
            ceedObj.VisitSlNo = VisitNo
            ceedObj.PatientNo = pt_no
            ceedObj.UserCode = Session("UserCode")
            ceedObj.eAuthFileName = eAuthreqFile
            ceedObj_copy = objOpConsult.GetOpConsultation(VisitNo, pt_no, hdn_doctor.Value, "N")
            ceedObj.VisitDate = ceedObj_copy.VisitDate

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


            oCeedFile = ceedBLL.Generate_eAuthorization(pt_no, VisitNo, hdn_doctor.Value, ceedlist, _
                                    ceedObj_copy, HospitalDto, False, Dispostionflag, eAuthID, eAuthFileName, _
                                    eAuthpath, ProcCode, ProcNewFilename, txtRemarks.Value, False)
            ceedObj_copy.eAuthID = eAuthID
            eAuthFileId = eAuthID
            Dim xml() As Byte = Nothing
            Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(oCeedFile)

            Dim ws As New eAuthorization.ValidateTransactionsSoapClient("ValidateTransactionsSoap1", pMsg)
            Dim Status As String = ""
            status_ceed = ws.UploadTransaction(DHALOGINNAME, DHALOGINPASSWORD, bytes, eAuthreqFile, Status, xml)
            Dim path As String = Server.MapPath("..") & "\XML\"

            If Not IsNothing(xml) Then
                File.AppendAllText(path & "eAuthError" & Format(Now(), "dd-MM-yyyy HH-mm-ss") & ".xml", System.Text.Encoding.ASCII.GetString(xml))
                Dim arr() As String = System.Text.Encoding.ASCII.GetString(xml).Split(Chr(13))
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
            If strerrormsg1 = "" Then
                objInvestigation.UpdateAuthorizationID(ceedObj_copy, True)
            End If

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
            obj.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to eauthorization');", False)
            Return False
        End Try


    End Function

    Private Function CanceleAuthorization(ByVal VisitNo As String, ByVal pt_no As String, ByVal DoCode As String) As Boolean
        Try
            Dim objInvestigation As New InvestigationBLL
            Dim objOpConsult As New OpConsultDto
            Dim objOpConsult_copy As New OpConsultDto
            Dim ceedBLL As New CeedBLL()
            Dim ceedlist As New List(Of CeedDto)
            Dim result_status As Integer = -1
            Dim obj As New GenFunction
            Dim objOpConsultBLL As New OpConsultBLL()
            Dim nw_newfilename As String = ""
            Dim HospitalDto As New HospitalDto
            Dim oCeedFile As String = "", str_error_msg As String, eauthorization_id As String = ""
            Dim sceed_filename As String
            Dim status_ceed As Integer = -1
            Dim updRelID As Integer
            Dim strerrormsg1 As String = ""
            Dim pMsg As String = ""
            Dim setBLL As New SettingsBLL()
            Dim dt As New DataTable
            Dim nw_eauth_link As String = ""
            Dim Nw_DHALINK As String = ""
            Dim NW_SENDERID As String = ""
            Dim Nw_PHSENDERID As String = ""
            Dim DHALOGINNAME As String = ""
            Dim DHALOGINPASSWORD As String = ""
            Dim Dispostionflag As String = ""
            Dim eAuthpath As String = ""
            Dim eAuthPathFolder As String = ""
            Dim eAuthFileName As String = ""
            Dim eAuthreqFile As String = ""
            Try
                btnCeed.Style.Add("display", "none")

                If grdProcDetls.Rows.Count = 0 Then
                    RunScript("ShowError('Warning','No procedures for cancellation.');", False)
                    Return False
                End If

                dt = setBLL.GetEClaimSettings()
                For idx = 0 To dt.Rows.Count - 1
                    Select Case dt.Rows(idx)("PARAMID")
                        Case "DHALINK"
                            Nw_DHALINK = dt.Rows(idx)("PARAMVALUE")
                        Case "DHALOGINNAME"
                            DHALOGINNAME = dt.Rows(idx)("PARAMVALUE")
                        Case "DHALOGINPASSWORD"
                            DHALOGINPASSWORD = dt.Rows(idx)("PARAMVALUE")
                        Case "DHADISPOSITIONFLAG"
                            Dispostionflag = dt.Rows(idx)("PARAMVALUE")
                        Case "SENDERID"
                            HospitalDto.HospitalSenderID = IIf(IsDBNull(dt.Rows(idx)("PARAMVALUE")), "", dt.Rows(idx)("PARAMVALUE"))
                        Case "PHSENDERID"
                            HospitalDto.HospitalPhSenderID = IIf(IsDBNull(dt.Rows(idx)("PARAMVALUE")), "", dt.Rows(idx)("PARAMVALUE"))
                        Case "EAUTHLINK"
                            nw_eauth_link = IIf(IsDBNull(dt.Rows(idx)("PARAMVALUE")), "", dt.Rows(idx)("PARAMVALUE"))
                    End Select
                Next

                eAuthFileName = "eAuthReq_" & Format(Now(), "dd-MM-yyyy HH-mm-ss") & ".xml"
                eAuthreqFile = eAuthFileName
                objOpConsult.eAuthFileName = eAuthreqFile

                objOpConsult_copy = objOpConsultBLL.GetOpConsultation(VisitNo, pt_no, hdn_doctor.Value, "N")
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
                eAuthreqFile = eAuthFileName
                objOpConsult.eAuthFileName = eAuthreqFile

                objOpConsult_copy = objOpConsultBLL.GetOpConsultation(VisitNo, pt_no, hdn_doctor.Value, "N")

                oCeedFile = ceedBLL.Generate_eAuthorization(pt_no, VisitNo, hdn_doctor.Value, ceedlist, objOpConsult_copy, HospitalDto, False, _
                                                            Dispostionflag, eauthorization_id, eAuthFileName, eAuthpath, ProcCode, ProcNewFilename, txtRemarks.Value, True)
                objOpConsult_copy.eAuthID = eauthorization_id

                Dim status As String = ""
                Dim status_code As Integer = -1

                Try
                    Dim xml() As Byte = Nothing
                    Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(oCeedFile)

                    Dim ws As New eAuthorization.ValidateTransactionsSoapClient("ValidateTransactionsSoap1", nw_eauth_link)
                    status_code = ws.UploadTransaction(DHALOGINNAME, DHALOGINPASSWORD, bytes, eAuthreqFile, status, xml)
                    Dim path As String = Server.MapPath("..") & "\XML\"

                    If Not IsNothing(xml) Then
                        File.AppendAllText(path & "eAuthCancelError" & Format(Now(), "dd-MM-yyyy HH-mm-ss") & ".xml", System.Text.Encoding.ASCII.GetString(xml))
                        Dim arr() As String = System.Text.Encoding.ASCII.GetString(xml).Split(Chr(13))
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

                    If strerrormsg1 = "" Then objInvestigation.UpdateAuthorizationID(objOpConsult_copy, False)
                    RunScript("   $('input, select,  textarea, #btnPrint, #btnSave').removeAttr('disabled'); ", True)

                Catch ex As Exception
                    obj.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
                    obj.RunScript(Me, "Blink();", True)
                    Return False
                End Try


                If status_code = 0 Then
                    ceedBLL.SaveCEEDLog(objOpConsult_copy, status)
                    btnCeed.Style.Remove("display")
                    Return False
                Else

                    If status <> "" Then
                        ceedBLL.SaveCEEDLog(objOpConsult_copy, status & strerrormsg1)
                        btnCeed.Style.Remove("display")
                        Return False
                    Else
                        If grdProcDetls.Rows.Count > 0 Then
                        End If
                        RunScript("ShowSuccess();", False)
                        Return True
                    End If
                End If


            Catch ex As Exception
                Dim obj1 As New GenFunction
                obj1.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
                RunScript("ShowError('Error','Failed to cancel eauthorization');", False)
                Return False
            End Try
        Finally

        End Try
    End Function

#End Region

#Region "Generate DataSet and Reports"

    <System.Web.Services.WebMethod()> _
    Public Shared Function UploadAttachFile(data As String, ptno As String, filename As String) As Dictionary(Of String, String)

        Dim obj As New GenFunction
        Dim byte1 As Byte() = Convert.FromBase64String(data)
        Dim mstream As New MemoryStream(byte1, 0, byte1.Length)
        mstream.Write(byte1, 0, byte1.Length)
        Dim result As New Dictionary(Of String, String)
        Dim fs As System.IO.FileStream
        Dim Nw_Serverfilename As String = "", pth As String
        Dim nw_patDocumentLink As String = ""
        Dim patientFileFolder As String

        pth = System.Web.HttpContext.Current.Server.MapPath(".") & "\..\Documents\Temp\"
        Dim nw_pt_no As String = ptno
        Dim Nw_FolderCreate() As String = nw_pt_no.Split("/"c)

        Try
            Dim setDal As New SettingsBLL()
            Dim nw_patientDocumentDal As New EclaimResubmissionDto
            Dim DeclaimResubBLL As New EclaimResubmissionBLL

            Dim hospitalSettingsDto As New HospitalSettingsDto()
            hospitalSettingsDto = setDal.GetHospitalSettings()

            Dim nw_ftp_path As String = ""
            Dim nw_ftp_user_name As String = ""
            Dim nw_ftp_password As String = ""

            nw_ftp_path = hospitalSettingsDto.FtpImagePath
            nw_ftp_user_name = hospitalSettingsDto.FtpUserName
            nw_ftp_password = hospitalSettingsDto.FtpPassword

            filename = IO.Path.GetFileName(filename)
            Dim tempRoot As String = IO.Path.GetFullPath(pth)
            Dim tempTarget As String = IO.Path.GetFullPath(pth & ptno & filename)
            If HasParentSegment(ptno) OrElse Not tempTarget.StartsWith(tempRoot, StringComparison.OrdinalIgnoreCase) Then
                result.Add("Flag", "Failure")
                Return result
            End If
            Nw_Serverfilename = ptno.Replace("/", "") & filename

            If Not (mstream Is Stream.Null) Or Not IsNothing(mstream) Then
                'Ver 1.0.0 Start
                If Not Directory.Exists(pth) Then
                    Dim directoryInfo As DirectoryInfo = Directory.CreateDirectory(pth)
                End If
                'Ver 1.0.0 End
                'Ver 1.0.1 Start
                Dim fileInfo As System.IO.FileInfo
                fileInfo = New System.IO.FileInfo(pth & Nw_Serverfilename)
                If fileInfo.Exists Then
                    File.Delete(pth & Nw_Serverfilename)
                End If
                'Ver 1.0.1 End

                fs = New System.IO.FileStream(pth & Nw_Serverfilename, System.IO.FileMode.CreateNew,
                                            System.IO.FileAccess.ReadWrite)
                fs.Write(byte1, 0, byte1.Length)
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

            nw_patDocumentLink = patientFileFolder & Nw_FolderCreate(0).Trim & "/ProcedureRequestFiles/"

            If FolderCreate1(nw_patDocumentLink, hospitalSettingsDto.FtpUserName, hospitalSettingsDto.FtpPassword, hospitalSettingsDto.FtpImagePath, patientFileFolder & Nw_FolderCreate(0)) Then
            Else
                result.Add("Flag", "Failure")
            End If
            If uploadfile(byte1, hospitalSettingsDto.FtpImagePath & "/" & nw_patDocumentLink & Nw_Serverfilename, hospitalSettingsDto.FtpUserName, hospitalSettingsDto.FtpPassword, nw_ftp_path, nw_patDocumentLink, pth & Nw_Serverfilename) Then

                result("Flag") = "Success"
                result.Add("Filename", Nw_Serverfilename)
                result.Add("Filepath", hospitalSettingsDto.WebImagePath & "/" & nw_patDocumentLink & Nw_Serverfilename)
            Else
                result("Flag") = "Failure"
                result.Add("Filename", Nw_Serverfilename)
            End If
            If New System.IO.FileInfo(pth & Nw_Serverfilename).Exists Then
                File.Delete(pth & Nw_Serverfilename)
            End If
            Return result
        Catch ex As Exception
            If New System.IO.FileInfo(pth & Nw_Serverfilename).Exists Then
                File.Delete(pth & Nw_Serverfilename)
            End If
            obj.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            result("Flag") = "Failure"

            Return result

        Finally
            'Ver 1.0.0 Start
            mstream.Flush()
            mstream.Dispose()
            'Ver 1.0.0 End
        End Try
    End Function

    Private Shared Function HasParentSegment(ByVal value As String) As Boolean
        For Each segment As String In value.Split("/"c, "\"c)
            If segment.Trim() = ".." Then Return True
        Next
        Return False
    End Function


#End Region
End Class
