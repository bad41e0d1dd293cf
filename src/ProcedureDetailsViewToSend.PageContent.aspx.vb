Imports System.Data.SqlClient
Imports System.Text
Imports System.Web.Services
Imports System.Linq
Imports System.Data

Partial Class NS_DischargeRequest
    Inherits System.Web.UI.Page

    Protected WithEvents divLbl_pId As HtmlControls.HtmlGenericControl
    Protected WithEvents divLbl_PatientName As HtmlControls.HtmlGenericControl
    Protected WithEvents divLbl_DocName As HtmlControls.HtmlGenericControl
    Protected WithEvents divLbl_priority As HtmlControls.HtmlGenericControl
    Protected WithEvents divLbl_InsComp As HtmlControls.HtmlGenericControl
    Protected WithEvents divLbl_TpaName As HtmlControls.HtmlGenericControl
    Protected WithEvents divLbl_PolicyName As HtmlControls.HtmlGenericControl
    Protected WithEvents divLbl_PolicyType As HtmlControls.HtmlGenericControl
    Protected WithEvents divLbl_PolicyNo As HtmlControls.HtmlGenericControl
    Protected WithEvents divLbl_ReqFrom As HtmlControls.HtmlGenericControl
    Protected WithEvents divLbl_reqDate As HtmlControls.HtmlGenericControl
    Protected WithEvents divLbl_Scheme As HtmlControls.HtmlGenericControl
    Protected WithEvents ImgClaim As HtmlControls.HtmlImage
    Protected WithEvents ImageFile As HtmlControls.HtmlImage
    Protected WithEvents op_Status As HtmlControls.HtmlSelect

    Protected WithEvents DivNoContent As HtmlControls.HtmlGenericControl
    Protected WithEvents _a_claim As HtmlControls.HtmlAnchor
    Protected WithEvents _a_file As HtmlControls.HtmlAnchor
    Protected WithEvents gridclaimfile_list As GridView
    Protected WithEvents grdfilelist As GridView
    ''' <summary>
    ''' Hidden fields written by LoadPageContent from the procedure record so that client script and
    ''' later postbacks can read patient type, serial numbers and IP number without another lookup.
    ''' </summary>
    Protected WithEvents hdn_vsc_slno As HtmlControls.HtmlInputHidden
    Protected WithEvents hdn_pattype As HtmlControls.HtmlInputHidden
    Protected WithEvents hdnPreReqStatus As HtmlControls.HtmlInputHidden
    Protected WithEvents hdnIPNo As HtmlControls.HtmlInputHidden
    Protected WithEvents hdnpatyp As HtmlControls.HtmlInputHidden
    Protected WithEvents hdnSlno As HtmlControls.HtmlInputHidden

    Protected WithEvents hdnCheckFileUploaded1 As HtmlControls.HtmlInputHidden
    Protected WithEvents hdnCheckFileUploaded2 As HtmlControls.HtmlInputHidden


    ''' <summary>
    ''' Subfolder segment used in built file URLs. LoadPageContent sets it to "ClaimForm" and then
    ''' to "ProcedureRequest" when approval files exist, so after load it holds whichever branch ran
    ''' last.
    ''' </summary>
    Protected WithEvents hidFolderName As HtmlControls.HtmlInputHidden
    Protected WithEvents hdn_incode As HtmlControls.HtmlInputHidden
    Protected WithEvents hdn_tpacode As HtmlControls.HtmlInputHidden

    ''' <summary>
    ''' Page method that either just reports a removal state or saves a file-path status, and
    ''' returns a div id for the script to act on. The "A" section short-circuits on flag "2" and
    ''' the "C" section on flag "1"; any other divId comes back unchanged. The dictionary reads sit
    ''' before the Try, so a missing key escapes as an exception instead of being logged.
    ''' </summary>
    <WebMethod()>
    Public Shared Function btnRemovAFileSatus(ByVal paramData As Dictionary(Of String, String)) As String
        Dim divId, flag, patType As String
        Dim ptno As String = paramData("ptno")
        patType = paramData("pattype")
        Dim qseq, slno As String
        Dim vscslno As String = paramData("vscslno")
        qseq = paramData("qseq")
        divId = paramData("divId")
        slno = paramData("slno")
        flag = paramData("flag")
        Try
            Dim objGen As GenFunction
            Dim ObjInsuranceBLL As New Cylaza.Mediware.CAS.Domain.InsuranceBLL()
            Dim errCount As Integer = 0
            objGen = New GenFunction
            Dim saved As Boolean
            If divId = "A" Then
                If flag = "2" Then
                    divId = "rmvStatA"
                Else
                    ' Section A saves with vscslno and the query sequence qseq.
                    saved = ObjInsuranceBLL.SaveFilePath(slno, "A", patType, vscslno, "A", flag, qseq)
                    If Not saved Then
                        errCount = errCount + 1
                        divId = "A"
                    End If
                End If
            ElseIf divId = "C" Then
                If flag = "1" Then
                    divId = "rmvStatC"
                Else
                    ' Section C saves with the "R" code and an empty sequence. It uses the patient
                    ' number for inpatients ("IP") and vscslno otherwise; IIf evaluates both
                    ' values before choosing.
                    saved = ObjInsuranceBLL.SaveFilePath(slno, "R", patType, IIf(patType = "IP", ptno, vscslno), "C", flag, "")
                    If Not saved Then
                        errCount = errCount + 1
                        divId = "C"
                    End If
                End If
            End If
            ' On any failed save, the Boolean False is returned and converted to the string
            ' "False", the same value the Catch returns.
            If errCount = 0 Then
            Else
                Return False
            End If
        Catch ex As Exception
            Dim objGenFun As New GenFunction
            objGenFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            Return False
        End Try
        Return divId
    End Function

    ''' <summary>
    ''' Fills the page from the procedure given by the SlNo query value. It loads the insurance row,
    ''' stores keys in hidden fields, builds claim-form and approval file lists with web URLs, fills
    ''' the summary labels, and binds the procedure grid. Every field read uses row 0, so an empty
    ''' result throws inside the Try and ends in the "Failed to load" script.
    ''' </summary>
    Private Sub LoadPageContent()  '' Inpat, outpat
        Try
            Dim ObjInsuranceBLL As New Cylaza.Mediware.CAS.Domain.InsuranceBLL()
            Dim dtInsuDetls As New DataTable
            Dim Dt_Diagnosis As New DataTable
            Dim dtprocdetls As New DataTable
            Dim objgen As New GenFunction
            Dim sbHTML As New StringBuilder
            Dim docode As String
            Dim slno As String
            Dim flnm As String
            Dim patno As String

            hdnSlno.Value = Request.QueryString("SlNo")

            flnm = ""


            _a_file.Visible = False
            ImageFile.Visible = False
            dtInsuDetls = ObjInsuranceBLL.GetInsuranceDetailsByProcedureId(Request.QueryString("Slno").ToString(), "", "")
            patno = ""

            ' DBNull checks guard each optional column; a null value leaves the control's previous
            ' value in place.
            If Not IsDBNull(dtInsuDetls.Rows(0)("IN_CODE")) Then
                hdn_incode.Value = dtInsuDetls.Rows(0)("IN_CODE")
            End If
            If Not IsDBNull(dtInsuDetls.Rows(0)("TP_CODE")) Then
                hdn_tpacode.Value = dtInsuDetls.Rows(0)("TP_CODE")
            End If

            Dim ipop As String
            If Not IsDBNull(dtInsuDetls.Rows(0)("ipop")) Then
                ipop = dtInsuDetls.Rows(0)("ipop")
                ViewState("filename") = ipop.Trim()

                hdn_pattype.Value = ipop
                hdnpatyp.Value = ipop
            End If
            If Not IsDBNull(dtInsuDetls.Rows(0)("DO_CODE")) Then
                docode = dtInsuDetls.Rows(0)("DO_CODE")
                hdn_doctor.Value = docode
            End If
            If Not IsDBNull(dtInsuDetls.Rows(0)("VSC_SLNO")) Then
                slno = dtInsuDetls.Rows(0)("VSC_SLNO")
                hdn_vsc_slno.Value = slno
            End If

            If Not IsDBNull(dtInsuDetls.Rows(0)("VSCSLNO")) Then
                hdn_vslno.Value = dtInsuDetls.Rows(0)("VSCSLNO")
            End If


            ' Outpatients ("OP") take PT_NO as both the patient number and patno. For any other
            ' type, hdn_patientno is set from PT_NO unchecked and patno comes from IP_NO.
            If ipop = "OP" Then
                If Not IsDBNull(dtInsuDetls.Rows(0)("PT_NO")) Then
                    patno = dtInsuDetls.Rows(0)("PT_NO")
                    hdn_patientno.Value = patno
                End If
            Else
                hdn_patientno.Value = dtInsuDetls.Rows(0)("PT_NO")
                If Not IsDBNull(dtInsuDetls.Rows(0)("IP_NO")) Then
                    patno = dtInsuDetls.Rows(0)("IP_NO")
                    hdnIPNo.Value = dtInsuDetls.Rows(0)("IP_NO")
                End If
            End If
            ' flnm selects the claim-file set: the VSCSLNO value for outpatients and the IP number
            ' for inpatients. Any other type gets "".
            If ipop = "OP" Then
                flnm = hdn_vslno.Value '' vscslno if outpat
            ElseIf ipop = "IP" Then
                flnm = hdnIPNo.Value '' ip no if inpat
            Else
                flnm = ""
            End If
            Dim dt_weblink As New DataTable
            dt_weblink = ObjInsuranceBLL.Getweblink()
            ' The first cell of the first row is the web base URL for all file links; a null here
            ' aborts loading with a logged message.
            If IsDBNull(dt_weblink.Rows(0)(0)) Then
                Throw New Exception("Field HOC_WEB_IMAGEPATH in hospital table is empty")
            End If

            Dim weburl As String = dt_weblink.Rows(0)(0).ToString()
            Dim Dt_dfilelist As New DataTable()
            Dim Dt_dfile As New DataTable()
            Dim count_cc, count_cf As Integer
            count_cc = 0
            Dt_dfilelist.Columns.Add("SlNo")
            Dt_dfilelist.Columns.Add("sfpath")
            Dt_dfilelist.Columns.Add("sfilepath")
            Dt_dfilelist.Columns.Add("IQC_SLNO")
            Dt_dfilelist.Columns.Add("pdnslno")

            Dt_dfile = ObjInsuranceBLL.GetInsuranceClaimfiles(hdnSlno.Value, dtInsuDetls.Rows(0)("PT_NO"), flnm, ipop) 'Changes for outpat or inpat

            Dim rows_cf, rows_pa As DataRow
            Dim rwidx As Integer
            If Dt_dfile.Rows.Count > 0 Then
                ImgClaim.Visible = False
                hidFolderName.Value = "ClaimForm"
                ' Folder prefix rule: a missing setting gives "PatientDocs/", an empty setting
                ' gives no prefix, and any other value gets a trailing "/". For example, base W,
                ' setting "Docs", patient P1 and file a.pdf give W/Docs/P1/ClaimForm/a.pdf.
                Dim pdfFolderFlNm = System.Configuration.ConfigurationManager.AppSettings("PatientFileFolder")
                If IsNothing(pdfFolderFlNm) Then
                    pdfFolderFlNm = "PatientDocs/"   '' if the folder name not mention in web.config
                ElseIf String.IsNullOrEmpty(pdfFolderFlNm) Then      '' when folder name is empty '/'
                    pdfFolderFlNm = ""
                Else
                    pdfFolderFlNm = pdfFolderFlNm & "/"
                End If
                ' The header link uses sfilepath from the insurance row, not from the claim-file
                ' rows listed below.
                _a_claim.HRef = weburl & "/" & pdfFolderFlNm & hdn_patientno.Value & "/" & hidFolderName.Value.Trim() & "/" & dtInsuDetls.Rows(0)("sfilepath")
                Dim sno_cf As String
                sno_cf = ""


                For count_cc = 0 To Dt_dfile.Rows.Count - 1 Step 1
                    ' SlNo is 1-based: the first claim row gets 1, the second 2.
                    sno_cf = count_cc + 1
                    rows_cf = Dt_dfilelist.NewRow
                    rows_cf.Item("SlNo") = sno_cf

                    rows_cf.Item("sfpath") = Dt_dfile.Rows(count_cc)("sfilepath").ToString()
                    rows_cf.Item("sfilepath") = weburl & "/" & pdfFolderFlNm & hdn_patientno.Value & "/" & hidFolderName.Value.Trim() & "/" & Dt_dfile.Rows(count_cc)("sfilepath")
                    rows_cf.Item("IQC_SLNO") = Dt_dfile.Rows(count_cc)("INC_SLNO").ToString()
                    rows_cf.Item("pdnslno") = Dt_dfile.Rows(count_cc)("pdnslno").ToString()
                    rows_cf.EndEdit()
                    Dt_dfilelist.Rows.Add(rows_cf)
                Next
                Dim claimFileName As String = dtInsuDetls.Rows(0)("sfilepath").ToString()
                ' Remembered in ViewState so a later load can tell that claim files were shown
                ' before; the gridclaimfile_list block below tests it.
                ViewState("Weburlreplcd") = claimFileName
                _a_claim.InnerText = claimFileName
                ImgClaim.Visible = True
                hdnCheckFileUploaded1.Value = "3"
                Me.RunScript("$('#ImgClaim').show();", False)
            Else
                _a_claim.HRef = ""
                _a_claim.InnerText = ""
                ImgClaim.Visible = False
                Me.RunScript("$('#ImgClaim').hide();", False)
            End If
            Dim Dt_filelist As New DataTable()
            Dim rwIndex As Integer
            rwIndex = 0
            Dt_filelist.Columns.Add("SlNo")
            Dt_filelist.Columns.Add("apprfile")
            Dt_filelist.Columns.Add("apprfilepath")
            Dt_filelist.Columns.Add("IQC_SLNO")

            Dt_filelist.Columns.Add("IDN_SEQUENCE")
            Dt_filelist.Columns.Add("IDN_QUERYSEQUENCE")

            If Not IsDBNull(dtInsuDetls.Rows(0)("apprfilepath")) Then
                ImageFile.Visible = False
                hidFolderName.Value = "ProcedureRequest"
                Dim pdfFolderFlNm = System.Configuration.ConfigurationManager.AppSettings("PatientFileFolder")
                If IsNothing(pdfFolderFlNm) Then
                    pdfFolderFlNm = "PatientDocs/"   '' if the folder name not mention in web.config
                ElseIf String.IsNullOrEmpty(pdfFolderFlNm) Then      '' when folder name is empty '/'
                    pdfFolderFlNm = ""
                Else
                    pdfFolderFlNm = pdfFolderFlNm & "/"
                End If
                Dim apfnm As String
                apfnm = ""
                Dim appfldscno, sno As String
                sno = ""
                appfldscno = ""
                hdnPreReqStatus.Value = IIf(IsNothing(Request.QueryString("Status")), "", Request.QueryString("Status")) '" "N ,P, ,C"

                ' Keeps only insurance rows whose IDC_STATUS equals the Status query value, with
                ' single quotes doubled so the value cannot break the filter expression. A missing
                ' Status filters on "".
                dtInsuDetls.DefaultView.RowFilter = "IDC_STATUS = '" & hdnPreReqStatus.Value.Replace("'", "''") & "' "
                Dim dtApprFiles As DataTable = dtInsuDetls.DefaultView.ToTable
                If dtApprFiles.Rows.Count > 0 Then
                    For rwIndex = 0 To dtApprFiles.Rows.Count - 1
                        Dim rows As DataRow
                        sno = rwIndex + 1
                        rows = Dt_filelist.NewRow
                        rows.Item("SlNo") = sno
                        rows.Item("apprfile") = dtApprFiles.Rows(rwIndex)("apprfilepath").ToString()
                        rows.Item("apprfilepath") = weburl & "/" & pdfFolderFlNm & hdn_patientno.Value & "/" & hidFolderName.Value.Trim() & "/" & dtApprFiles.Rows(rwIndex)("apprfilepath")
                        rows.Item("IQC_SLNO") = dtApprFiles.Rows(rwIndex)("IQC_SLNO").ToString()
                        rows.Item("IDN_SEQUENCE") = dtApprFiles.Rows(rwIndex)("IDN_SEQUENCE").ToString()
                        rows.Item("IDN_QUERYSEQUENCE") = dtApprFiles.Rows(rwIndex)("IDN_QUERYSEQUENCE").ToString()
                        rows.EndEdit()
                        Dt_filelist.Rows.Add(rows)
                    Next
                    ImageFile.Visible = True
                    ImageFile.Style("display") = "normal"
                    hdnCheckFileUploaded2.Value = "4"
                    Me.RunScript("$('#ImageFile').show();", False)
                Else
                    ImageFile.Visible = False
                End If
            Else
                ' In VB, Nothing compares equal to "", so this branch runs only when ViewState
                ' "Weburl" holds a non-empty value.
                If ViewState("Weburl") <> Nothing Or ViewState("Weburl") <> "" Then
                    ImageFile.Visible = True
                    ImageFile.Style("display") = "normal"
                    hdnCheckFileUploaded2.Value = "4"
                    Me.RunScript("$('#ImageFile').show();", False)
                Else
                    ImageFile.Visible = False
                    Me.RunScript("$('#ImageFile').hide();", False)
                End If
            End If

            ' Before rebinding, the last row of the grid as it stood from the previous render is
            ' read back from its controls and appended. This has to happen before DataBind, which
            ' replaces those rows. With 3 existing rows, index 2 is copied and the new row gets
            ' SlNo 3.
            If grdfilelist.Rows.Count > 0 Then
                If ViewState("Weburl") <> Nothing Or ViewState("Weburl") <> "" Then
                    rwIndex = grdfilelist.Rows.Count - 1
                    Dim rows As DataRow
                    rows = Dt_filelist.NewRow
                    rows.Item("SlNo") = rwIndex + 1
                    rows.Item("apprfile") = CType(grdfilelist.Rows(rwIndex).FindControl("txtfilename"), HtmlControls.HtmlInputText).Value
                    rows.Item("apprfilepath") = CType(grdfilelist.Rows(rwIndex).FindControl("hidfilepath"), HtmlControls.HtmlInputHidden).Value
                    rows.Item("IQC_SLNO") = CType(grdfilelist.Rows(rwIndex).FindControl("hidIqcSlno"), HtmlControls.HtmlInputHidden).Value
                    rows.Item("IDN_SEQUENCE") = CType(grdfilelist.Rows(rwIndex).FindControl("hidseq"), HtmlControls.HtmlInputHidden).Value
                    rows.Item("IDN_QUERYSEQUENCE") = CType(grdfilelist.Rows(rwIndex).FindControl("hid_qseq"), HtmlControls.HtmlInputHidden).Value
                    rows.EndEdit()
                    Dt_filelist.Rows.Add(rows)
                End If

            End If
            grdfilelist.DataSource = Dt_filelist
            grdfilelist.DataBind()

            ' Same carry-over for claim files, keyed on ViewState "Weburlreplcd", which is set
            ' only when claim files were found.
            If gridclaimfile_list.Rows.Count > 0 Then
                If ViewState("Weburlreplcd") <> Nothing Or ViewState("Weburlreplcd") <> "" Then
                    rwIndex = gridclaimfile_list.Rows.Count - 1
                    rows_cf = Dt_dfilelist.NewRow
                    rows_cf.Item("SlNo") = rwIndex + 1
                    rows_cf.Item("sfpath") = CType(gridclaimfile_list.Rows(rwIndex).FindControl("txt_cl_filename"), HtmlControls.HtmlInputText).Value
                    rows_cf.Item("sfilepath") = CType(gridclaimfile_list.Rows(rwIndex).FindControl("hid_cl_filepath"), HtmlControls.HtmlInputHidden).Value
                    rows_cf.Item("IQC_SLNO") = CType(gridclaimfile_list.Rows(rwIndex).FindControl("hidIqcSlno_cl"), HtmlControls.HtmlInputHidden).Value
                    rows_cf.Item("pdnslno") = CType(gridclaimfile_list.Rows(rwIndex).FindControl("hidseq_cl"), HtmlControls.HtmlInputHidden).Value
                    rows_cf.EndEdit()
                    Dt_dfilelist.Rows.Add(rows_cf)

                End If
            End If
            gridclaimfile_list.DataSource = Dt_dfilelist
            gridclaimfile_list.DataBind()

            Dt_Diagnosis = ObjInsuranceBLL.GetDiagnosisDetails(docode, slno, ipop, patno, "")

            divLbl_pId.InnerText = dtInsuDetls.Rows(0)("PT_NO")
            divLbl_PatientName.InnerText = dtInsuDetls.Rows(0)("PATIENTNAME")
            If Not IsDBNull(dtInsuDetls.Rows(0)("INC_DESC")) Then
                divLbl_InsComp.InnerText = dtInsuDetls.Rows(0)("INC_DESC")
            End If
            If Not IsDBNull(dtInsuDetls.Rows(0)("TPA_NAME")) Then
                divLbl_TpaName.InnerText = dtInsuDetls.Rows(0)("TPA_NAME")
            End If
            If Not IsDBNull(dtInsuDetls.Rows(0)("POC_NAME")) Then
                divLbl_PolicyName.InnerText = dtInsuDetls.Rows(0)("POC_NAME")
            End If
            If Not IsDBNull(dtInsuDetls.Rows(0)("POC_TYPE")) Then
                ' Only "I" and "G" are mapped; any other policy type leaves the label as it was.
                If dtInsuDetls.Rows(0)("POC_TYPE") = "I" Then
                    divLbl_PolicyType.InnerText = "Individual"
                ElseIf dtInsuDetls.Rows(0)("POC_TYPE") = "G" Then
                    divLbl_PolicyType.InnerText = "Group"
                End If
            End If
            If Not IsDBNull(dtInsuDetls.Rows(0)("INS_POLICYNO")) Then
                divLbl_PolicyNo.InnerText = dtInsuDetls.Rows(0)("INS_POLICYNO")
            End If
            If Not IsDBNull(dtInsuDetls.Rows(0)("OUC_DESC")) Then
                divLbl_ReqFrom.InnerText = dtInsuDetls.Rows(0)("OUC_DESC")
            End If
            If Not IsDBNull(dtInsuDetls.Rows(0)("INS_DATE")) Then
                divLbl_reqDate.InnerText = dtInsuDetls.Rows(0)("INS_DATE")
            End If
            divLbl_DocName.InnerText = dtInsuDetls.Rows(0)("DOC_NAME")
            If Not IsDBNull(dtInsuDetls.Rows(0)("INS_PRIORITY")) Then
                If dtInsuDetls.Rows(0)("INS_PRIORITY") = "L" Then
                    divLbl_priority.InnerText = "Low"
                ElseIf dtInsuDetls.Rows(0)("INS_PRIORITY") = "H" Then
                    divLbl_priority.InnerText = "High"
                End If
            End If
            ' The patient type is appended to the priority text; for example, "H" with "IP" shows
            ' "High  /  IP", and an unmapped priority shows only "  /  IP".
            divLbl_priority.InnerText = divLbl_priority.InnerText & "  /  " & dtInsuDetls.Rows(0)("ipop")
            If Not IsDBNull(dtInsuDetls.Rows(0)("SCC_DESC")) Then
                divLbl_Scheme.InnerText = dtInsuDetls.Rows(0)("SCC_DESC")
            End If

            hdnPreReqStatus.Value = IIf(IsNothing(Request.QueryString("Status")), "", Request.QueryString("Status"))
            ' For any status other than "N", the drop-down shows INC_CLOSE when present and
            ' otherwise falls back to the Status value itself.
            If hdnPreReqStatus.Value <> "N" Then
                If Not IsDBNull(dtInsuDetls.Rows(0)("INC_CLOSE")) Then
                    op_Status.Value = dtInsuDetls.Rows(0)("INC_CLOSE")
                Else
                    op_Status.Value = hdnPreReqStatus.Value
                End If

            End If

            If Dt_Diagnosis.Rows.Count > 0 Then
                If Not IsDBNull(Dt_Diagnosis.Rows(0)("Icd_Code")) Then
                End If
            End If
            dtprocdetls = ObjInsuranceBLL.GetProcedureDetails(Request.QueryString("Slno").ToString(), "", "N") '' N -->print out
            If dtprocdetls.Rows.Count > 0 Then
                grdProcDetls.DataSource = dtprocdetls
                grdProcDetls.DataBind()
                ' Links are set by matching each grid row index to the same data row index, so
                ' this relies on the grid showing every data row in order.
                For rwIndex = 0 To grdProcDetls.Rows.Count - 1
                    CType(grdProcDetls.Rows(rwIndex).FindControl("lnk_procviewFile"), HtmlControls.HtmlAnchor).HRef = dtprocdetls.Rows(rwIndex)("inc_filepath").ToString()
                    CType(grdProcDetls.Rows(rwIndex).FindControl("lnk_procviewFile"), HtmlControls.HtmlAnchor).Visible = True
                Next
                DivNoContent.Visible = False
            Else
                DivNoContent.Visible = True
                DivNoContent.InnerHtml = "<br /><div class='cssNoContent'>There is no Pending Procedures.</div>"
            End If
        Catch ex As Exception
            ' All load failures are logged with the request URL and shown to the user as one
            ' generic error.
            Dim objGenFun As New GenFunction
            objGenFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to load the request.');")
        End Try
    End Sub


End Class
