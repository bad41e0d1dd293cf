Imports System.Data
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Services
Imports System.Web.HttpContext
Imports System.Web.Mail
Imports Microsoft.VisualBasic
Imports System.Configuration
Imports System.Net.Mail
Imports Cylaza.Mediware
Imports System.Reflection

Partial Class NS_DischargeRequest
    Inherits System.Web.UI.Page





    ''' <summary>
    ''' Fills the page's hidden fields from the procedure's insurance record, then builds the grid
    ''' of attached files. The grid holds only rows whose IDC_STATUS equals hdn_opstatus. Any
    ''' failure is logged and reported through one generic error script, so a partly filled page can
    ''' remain.
    ''' </summary>
    Private Sub LoadPageContent_opstatus()
        Try
            Dim ibll As New Cylaza.Mediware.CAS.Domain.InsuranceBLL
            Dim dt_ipdet, dt_patimagedetails As New DataTable
            Dim row As DataRow
            Dim lstrDocSno, lstrPatientId, lstrPType As String
            Dim selector As String
            Dim lstrFolderName, lstrTargetSubFolderPath, lstrPatFolder, lstrAppFileName, lstrClaimFileName As String
            hdnSlno.Value = Request.QueryString("SlNo")
            ImageFile.Visible = False

            ' Every read below uses Rows(0), so the lookup must return at least one row. An empty
            ' result throws, and the Catch at the end handles it.
            dt_ipdet = ibll.GetInsuranceDetailsByProcedureId(Request.QueryString("Slno").ToString, "", "")
            If Not IsDBNull(dt_ipdet.Rows(0)("IN_CODE")) Then
                hdn_incode.Value = dt_ipdet.Rows(0)("IN_CODE")
            End If
            If Not IsDBNull(dt_ipdet.Rows(0)("TP_CODE")) Then
                hdn_tpacode.Value = dt_ipdet.Rows(0)("TP_CODE")
            End If
            If Not IsDBNull(dt_ipdet.Rows(0)("ipop")) Then
                lstrPType = dt_ipdet.Rows(0)("ipop")
                ' ViewState("filename") briefly holds the trimmed patient type. uploadfile later
                ' overwrites this key with the uploaded file name.
                Me.ViewState("filename") = lstrPType.Trim
                hdn_pattype.Value = lstrPType
                hdnpatyp.Value = lstrPType
            End If

            If Not IsDBNull(dt_ipdet.Rows(0)("DO_CODE")) Then
                lstrDocSno = dt_ipdet.Rows(0)("DO_CODE")
                hdn_doctor.Value = lstrDocSno
            End If

            If Not IsDBNull(dt_ipdet.Rows(0)("VSC_SLNO")) Then
                selector = dt_ipdet.Rows(0)("VSC_SLNO")
                hdn_vsc_slno.Value = selector
            End If
            If Not IsDBNull(dt_ipdet.Rows(0)("VSCSLNO")) Then
                hdn_vslno.Value = dt_ipdet.Rows(0)("VSCSLNO")
            End If
            ' If ipop was DBNull, lstrPType stays Nothing, the comparison with "OP" is False, and
            ' the inpatient branch runs.
            If lstrPType = "OP" Then
                If Not IsDBNull(dt_ipdet.Rows(0)("PT_NO")) Then
                    lstrPatientId = dt_ipdet.Rows(0)("PT_NO")
                    hdn_patientno.Value = lstrPatientId
                End If
            Else
                hdn_patientno.Value = dt_ipdet.Rows(0)("PT_NO")
                If Not IsDBNull(dt_ipdet.Rows(0)("IP_NO")) Then
                    lstrPatientId = dt_ipdet.Rows(0)("IP_NO")
                    hdnIPNo.Value = dt_ipdet.Rows(0)("IP_NO")
                End If
            End If

            Dim WbDT As DataTable
            WbDT = ibll.Getweblink()
            Dim WebPath As String
            ' Only the first column of the first row from Getweblink is used as the web root for
            ' building file links.
            If IsDBNull(WbDT.Rows(0).Item(0)) Then
                Throw New Exception("Field HOC_WEB_IMAGEPATH in hospital table is empty")
            Else
                WebPath = WbDT.Rows(0).Item(0).ToString
            End If


            ' The grid table is built with untyped string columns. It is bound at the end even
            ' when it stays empty, which clears any earlier rows in grdfilelist.
            Dim DT As New DataTable()
            Dim ik As Integer = 0
            DT.Columns.Add("SlNo")
            DT.Columns.Add("apprfile")
            DT.Columns.Add("apprfilepath")
            DT.Columns.Add("IQC_SLNO")
            DT.Columns.Add("IDN_SEQUENCE")
            DT.Columns.Add("IDN_QUERYSEQUENCE")
            If Not IsDBNull(dt_ipdet.Rows(0)("apprfilepath")) Then
                ImageFile.Visible = False
                hidFolderName.Value = "ProcedureRequest"
                ' A missing PatientFileFolder key falls back to "PatientDocs/". An empty value
                ' gives no folder segment at all. Any other value gets a trailing "/", so it joins
                ' the later path pieces directly.
                lstrPatFolder = ConfigurationManager.AppSettings("PatientFileFolder")
                If IsNothing(lstrPatFolder) Then
                    lstrPatFolder = "PatientDocs/"

                ElseIf String.IsNullOrEmpty(lstrPatFolder) Then
                    lstrPatFolder = ""
                Else
                    lstrPatFolder = lstrPatFolder & "/"
                End If

                lstrTargetSubFolderPath = ""
                lstrFolderName = ""
                lstrAppFileName = ""
                lstrClaimFileName = ""
                ' A missing Status query value is stored as "" so that hdnPreReqStatus never holds
                ' Nothing.
                hdnPreReqStatus.Value = IIf(IsNothing(Request.QueryString("Status")), "", Request.QueryString("Status"))

                ' Single quotes in the status are doubled so the value stays one literal inside
                ' the RowFilter expression. ToTable then copies only the matching rows.
                dt_ipdet.DefaultView.RowFilter = "IDC_STATUS = '" & hdn_opstatus.Value.Replace("'", "''") & "' "
                dt_patimagedetails = dt_ipdet.DefaultView.ToTable
                If dt_patimagedetails.Rows.Count > 0 Then
                    For ik = 0 To dt_patimagedetails.Rows.Count - 1
                        ' ik is zero-based, so the display serial is ik + 1: the third matching
                        ' row shows SlNo 3.
                        lstrAppFileName = Val(ik) + 1
                        row = DT.NewRow()
                        row("SlNo") = lstrAppFileName
                        row("apprfile") = dt_patimagedetails.Rows(ik)("apprfilepath").ToString()
                        ' The link is made from web root, patient folder, patient number,
                        ' subfolder and stored name. For example, root W, default folder, patient
                        ' P1 and file a.pdf give W/PatientDocs/P1/ProcedureRequest/a.pdf.
                        row("apprfilepath") = WebPath & "/" & lstrPatFolder & hdn_patientno.Value & "/" & hidFolderName.Value.Trim & "/" & dt_patimagedetails.Rows(ik)("apprfilepath")
                        row("IQC_SLNO") = dt_patimagedetails.Rows(ik)("IQC_SLNO").ToString()
                        row("IDN_SEQUENCE") = dt_patimagedetails.Rows(ik)("IDN_SEQUENCE").ToString()
                        row("IDN_QUERYSEQUENCE") = dt_patimagedetails.Rows(ik)("IDN_QUERYSEQUENCE").ToString()
                        row.EndEdit()
                        DT.Rows.Add(row)
                    Next
                    ImageFile.Visible = True
                    ImageFile.Style.Item("display") = "normal"
                    ' The value "4" in hdnCheckFileUploaded2 marks that existing files were found
                    ' for this status.
                    hdnCheckFileUploaded2.Value = "4"
                    ' The server-side Visible flag and the client-side jQuery calls both control
                    ' ImageFile, so the display depends on both.
                    RunScript("$('#ImageFile').show();")
                    RunScript("$('#ImageFile').attr('style', ' height:24px;display:normal');")
                Else
                    ImageFile.Visible = False
                    ImageFile.Style.Item("display") = "normal"
                    RunScript("$('#ImageFile').hide();")
                    ImageFile.Style.Item("display") = "normal"
                End If
            Else
                Me.ViewState("Weburl") = ""
                If Me.ViewState("Weburl") <> Nothing Or Me.ViewState("Weburl") <> "" Then

                    ImageFile.Visible = True
                    ImageFile.Style.Item("display") = "normal"
                    hdnCheckFileUploaded2.Value = "4"
                    RunScript("$('#ImageFile').show();")
                Else
                    ImageFile.Visible = False
                    RunScript("$('#ImageFile').hide();")
                    ImageFile.Style.Item("display") = "normal"

                End If
            End If

            grdfilelist.DataSource = DT
            grdfilelist.DataBind()
        Catch ex As Exception
            Dim Dfunction As New GenFunction
            Dfunction.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to load the files.');")
        End Try
    End Sub
    ''' <summary>
    ''' When addScriptTag is True, the script is wrapped to run on document ready. Otherwise it runs
    ''' where the block is emitted.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag Then
            Script = "$(document).ready(function() {   " & Script & "});"
        End If
        ' The key combines the current second with a random number. This keeps several scripts
        ' registered in the same postback from sharing a key, which would make later ones be
        ' skipped.
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, DateTime.Now.ToString("yyyyMMddHHmmss") & CStr(Rnd(1500)), Script, True)
    End Sub

    ''' <summary>
    ''' An empty sMessage clears and hides divMessage. Any other text is shown, and with bAutoHide
    ''' it fades after 6000 ms.
    ''' </summary>
    Private Sub ShowMessage(ByVal sMessage As String, Optional ByVal bAutoHide As Boolean = True)
        Dim lstrScript As String

        If sMessage = "" Then
            lstrScript = "$('#divMessage').html('').hide();"
        Else
            ' sMessage is placed inside a single-quoted script string, so callers must pass text
            ' without single quotes.
            lstrScript = "$('#divMessage').html('" & sMessage & "');$('#divMessage').show();"
            If bAutoHide Then
                lstrScript = lstrScript & "$('#divMessage').delay(6000).fadeOut('slow');"
            End If
        End If

        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, DateTime.Now.ToString("yyyyMMddHHmmss") & CStr(Rnd(500)), lstrScript, True)
    End Sub
    ''' <summary>
    ''' This button always uses flag "CF", so its files go under the ClaimForm subfolder. The check
    ''' here stops an empty post before uploadfile runs.
    ''' </summary>
    Protected Sub btn_upload_Click(sender As Object, e As EventArgs) Handles btn_upload.Click
        If txt_fileupload.HasFile Then 'SourceFile
            uploadfile("CF")
        Else
            RunScript("ShowError('Warning','Chose a file to upload');")
        End If
    End Sub

    ''' <summary>
    ''' Validates one uploaded file's extension against the DocumentFileTypes setting and hands it
    ''' to FileUpload under the patient's folder. For the main control, it also writes a query log
    ''' entry. The Flag chooses the subfolder: "PD" or "PRD" give ProcedureRequest, and "CF" gives
    ''' ClaimForm.
    ''' </summary>
    Public Sub uploadfile(ByVal Flag As String)

        ' This is the temporary folder one level above the page directory, passed to FileUpload as
        ' its working path.
        Dim lstrfilepath As String = Server.MapPath(".") & "\..\Documents\Temp\"
        Dim sSource = divLbl_pId.InnerText
        Dim splitsource As String()
        ' Only the text before the first "/" in divLbl_pId is used as the patient folder name. For
        ' example, "P123 / name" gives "P123".
        splitsource = sSource.Split("/")
        Dim lstrPatientFileFolder As String

        Dim ibll As New Cylaza.Mediware.CAS.Domain.InsuranceBLL

        ' Any other flag leaves hidFolderName with whatever value it already had.
        If Flag = "PD" Or Flag = "PRD" Then
            hidFolderName.Value = "ProcedureRequest"
        ElseIf Flag = "CF" Then
            hidFolderName.Value = "ClaimForm"
        End If

        lstrPatientFileFolder = ConfigurationManager.AppSettings("PatientFileFolder")
        If IsNothing(lstrPatientFileFolder) Then
            lstrPatientFileFolder = "PatientDocs/"

        ElseIf String.IsNullOrEmpty(lstrPatientFileFolder) Then
            lstrPatientFileFolder = ""
        Else
            lstrPatientFileFolder = lstrPatientFileFolder & "/"
        End If

        ' For example, the default folder, patient P123 and flag CF give
        ' "PatientDocs/P123/ClaimForm/".
        Dim lstrPatient_Folder As String = lstrPatientFileFolder & splitsource(0).Trim & "/" & hidFolderName.Value.Trim & "/"
        If Flag = "PD" Or Flag = "PRD" Then
            Me.ViewState("ProCDocs") = lstrPatient_Folder
        ElseIf Flag = "CF" Then
            Me.ViewState("ClaimDocs") = lstrPatient_Folder
        End If

        Try
            ' txt_fileupload takes priority. txt_apprfileupload is looked at only when the first
            ' control is empty.
            If txt_fileupload.HasFile Then
                If txt_fileupload.HasFile Then
                    hdnCheckFileUploaded1.Value = "1"
                    Dim str As String = txt_fileupload.FileName
                    hdnClaimFile.Value = txt_fileupload.FileName
                    Dim FileNameString As String
                    FileNameString = Path.GetFileName(str)
                    Dim lstreplacefilename As String = FileNameString
                    ' Only spaces are removed. A name with underscores but no spaces passes
                    ' through unchanged.
                    If lstreplacefilename.Contains(" ") Or lstreplacefilename.Contains("_") Then
                        FileNameString = lstreplacefilename.Replace(" ", "")
                    End If

                    ' This space-stripped name is the one handed to FileUpload as the stored file
                    ' name.
                    Me.ViewState("filename") = FileNameString

                    lblClaim.Value = FileNameString

                    Dim ClaimExt As String
                    ' The extension is the text after the last dot, so "my scan.PDF" gives "PDF".
                    ' A name with no dot gives an index of -1 + 1 = 0, so the whole name is
                    ' treated as the extension.
                    ClaimExt = FileNameString.Substring(FileNameString.LastIndexOf(".") + 1).Trim()
                    Dim sFileTypes As String()
                    ' If DocumentFileTypes is absent, ToString fails on Nothing and the Catch
                    ' reports a failed upload.
                    Me.ViewState("sFileTypes") = ConfigurationManager.AppSettings("DocumentFileTypes")
                    Dim lstrFileType = Me.ViewState("sFileTypes").ToString()
                    sFileTypes = lstrFileType.Split(",")


                    ' The comparison ignores case and the spaces around each list entry. With the
                    ' setting "pdf, jpg", both "PDF" and "Jpg" match.
                    Dim lstrExtList As IEnumerable(Of String) = From n In sFileTypes
                                                                Where ClaimExt.ToLower = n.Trim.ToLower
                                                                Select UploadFileID = n.ToString

                    ' With no match, FirstOrDefault returns Nothing, and in Visual Basic Nothing =
                    ' "" is True, so the upload is refused.
                    If lstrExtList.FirstOrDefault = "" Then
                        RunScript("ShowError('Warning','Uploaded file type is not allowed');")
                        Exit Sub
                    End If
                    ' The query log is saved only after FileUpload reports True. If it reports
                    ' False, no message is shown.
                    If (FileUpload(hidFolderName.Value, Me.ViewState("filename"), lstrfilepath, lstrPatient_Folder, lstrPatientFileFolder & splitsource(0).Trim & "/", lstrPatientFileFolder) = True) Then

                        ' The entry is saved with status "R". For inpatients the IP number is
                        ' passed, and for others the visit serial is passed.
                        If ibll.SaveQueryLog(Request.QueryString("SlNo"), "R", op_Status.Value, txtQuery.Value, hdn_doctor.Value, hdn_patientno.Value, qryAskTo.Value, Me.ViewState("items"), hdn_pattype.Value, IIf(hdn_pattype.Value = "IP", hdnIPNo.Value, hdn_vsc_slno.Value), "Proc", Me.ViewState("items_app")) = False Then
                            RunScript("ShowError('Error','Failed to save query log.');")
                            Exit Sub
                        Else
                            RunScript("ShowError('Warning','File uploaded.');")
                            Exit Sub
                        End If
                    End If
                End If
            Else
                If txt_apprfileupload.HasFile Then

                    If txt_apprfileupload.HasFile Then
                        Dim str As String = txt_apprfileupload.FileName
                        hdnClaimFile.Value = txt_apprfileupload.FileName
                        Dim FileNameString As String
                        FileNameString = Path.GetFileName(str)
                        Dim lstreplacefilename As String = FileNameString
                        If lstreplacefilename.Contains(" ") Or lstreplacefilename.Contains("_") Then
                            FileNameString = lstreplacefilename.Replace(" ", "")
                        End If
                        ' The value "2" in hdnCheckFileUploaded2 marks that the approval control
                        ' supplied the file.
                        hdnCheckFileUploaded2.Value = "2"

                        lblFile.Value = FileNameString

                        Dim Ext As String
                        Dim fileFilePath As String
                        Dim str1 As String = txt_apprfileupload.FileName
                        hdnQueryAttachFile.Value = txt_apprfileupload.FileName
                        Dim FileNameString1 As String
                        FileNameString1 = Path.GetFileName(str1)
                        Dim lstreplaceRejectfilename As String = FileNameString1
                        If lstreplaceRejectfilename.Contains(" ") Or lstreplaceRejectfilename.Contains("_") Then
                            FileNameString1 = lstreplaceRejectfilename.Replace(" ", "")
                        End If

                        Me.ViewState("filename") = FileNameString1

                        fileFilePath = txt_apprfileupload.FileName
                        ' The extension here comes from the raw file name, before spaces are
                        ' removed. It is checked against the same DocumentFileTypes list.
                        Ext = fileFilePath.Substring(fileFilePath.LastIndexOf(".") + 1).Trim()
                        Dim sFileTypesApp As String()
                        Me.ViewState("sFileTypes") = ConfigurationManager.AppSettings("DocumentFileTypes")
                        Dim lstrFileType = Me.ViewState("sFileTypes").ToString()
                        sFileTypesApp = lstrFileType.Split(",")

                        Dim lstrExtList As IEnumerable(Of String) = From n In sFileTypesApp
                                                                   Where Ext.ToLower = n.Trim.ToLower
                                                                   Select UploadFileID = n.ToString

                        If lstrExtList.FirstOrDefault = "" Then
                            RunScript("ShowError('Warning','Uploaded file type is not allowed');")
                            Exit Sub
                        End If
                        ' This branch writes no query log. It only confirms the upload when
                        ' FileUpload returns True.
                        If (FileUpload(hidFolderName.Value, Me.ViewState("filename"), lstrfilepath, lstrPatient_Folder, lstrPatientFileFolder & splitsource(0).Trim & "/", lstrPatientFileFolder) = True) Then


                            RunScript("ShowError('Warning','File uploaded.');")

                        End If
                    End If

                Else
                    ' Neither upload control has a file, so focus returns to the main control.
                    txt_fileupload.Focus()
                    RunScript("ShowError('Warning','File cannot be blank');")
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL.
            Dim Dfunction As New GenFunction
            Dfunction.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to upload the file.');")
        End Try
    End Sub

End Class
