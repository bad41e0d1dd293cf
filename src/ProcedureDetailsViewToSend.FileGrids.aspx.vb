Imports System.Data
Imports System.Web
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.Page

Imports System.IO
Imports System.Xml.XPath
Imports System.Net.Security
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core


Partial Public Class NS_DischargeRequest
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Saves the posted file locally under a time-stamped name, uploads that copy to the FTP image
    ''' folder, then rebuilds the matching file grid with the new entry appended. Returns True only
    ''' when folder creation and every later step succeed. Any exception, including a rethrown FTP
    ''' WebException, is logged by the outer handler and turns into False.
    ''' </summary>
    Private Function FileUpload(ByVal foldertype As String, ByVal FileName As String, ByVal sFilePath As String, ByVal folderName As String, ByVal patientfolder As String, ByVal rootfolder As String) As Boolean

        Dim objClsInsuranceBLL As New InsuranceBLL
        Dim timeStamp As String
        Dim virtualPath As String

        Dim blnSaveStatus As Boolean = False

        Try

            Dim objSettingsBll As New SettingsBLL
            Dim objSettingsDto As New HospitalSettingsDto

            ' FTP credentials and the FTP root path come from the hospital settings, so both the
            ' folder check and the upload below use the same server and login.
            objSettingsDto = objSettingsBll.GetHospitalSettings
            Dim nameParts(2) As String
            ' Nothing is saved or uploaded unless the target folder exists or can be created on
            ' the FTP server; otherwise the function returns False.
            If FolderCreate(folderName, objSettingsDto.FtpUserName, objSettingsDto.FtpPassword, objSettingsDto.FtpImagePath, patientfolder) Then
                Dim dotIndex As Integer
                Dim orgname As String
                ' Only the bare file name is kept, so a full client path sent by the browser does
                ' not become part of the stored name.
                FileName = Path.GetFileName(FileName)
                ' The split uses the last dot, so "scan.final.pdf" gives the name "scan.final" and
                ' the extension "pdf", and orgname is rebuilt as "scan.final.pdf".
                dotIndex = FileName.LastIndexOf(".")
                If dotIndex > 0 Then
                    nameParts(0) = FileName.Substring(0, dotIndex)
                    nameParts(1) = FileName.Substring(dotIndex + 1)
                End If
                orgname = nameParts(0)
                If nameParts.Length > 1 Then
                    orgname = orgname + "." + nameParts(1)
                End If
                ' The parts are joined without zero padding or separators, so day 5, hour 9 and
                ' minute 7 add "5", "9" and "7". The prefix only makes stored names differ between
                ' uploads made at different seconds.
                timeStamp = String.Concat(Day(DateTime.Now).ToString.Trim, Month(DateTime.Now).ToString.Trim, Year(DateTime.Now).ToString.Trim, Hour(DateTime.Now).ToString.Trim, Minute(DateTime.Now).ToString.Trim, Second(DateTime.Now).ToString.Trim)
                ' The folder type picks which upload control's file is written. Only the
                ' procedure-request branch records the stored name in a hidden field for the page.
                If foldertype = "ProcedureRequest" Then
                    txt_apprfileupload.SaveAs(sFilePath & timeStamp & orgname)
                    hdnQueryAttachFile.Value = timeStamp & orgname
                ElseIf foldertype = "ClaimForm" Then
                    txt_fileupload.SaveAs(sFilePath & timeStamp & orgname)
                End If
                ' From here on orgname is the time-stamped name, so the local path, the FTP path
                ' and the grid links all refer to the same file.
                orgname = timeStamp & orgname

                ' The first cell of the first row of this table is the public web base path used
                ' to build clickable links to uploaded files.
                Dim websitelink As DataTable = objClsInsuranceBLL.Getweblink()
                Try
                    Dim requestUriString As String

                    ' The FTP target is the image root, then the folder, then the stored name, for
                    ' example root "/" "Folder" "/" "512930159scan.pdf".
                    requestUriString = String.Concat(objSettingsDto.FtpImagePath.Trim(), "/", folderName, "/", orgname)
                    Dim reqFTP As System.Net.FtpWebRequest
                    reqFTP = CType(System.Net.FtpWebRequest.Create(requestUriString), System.Net.FtpWebRequest)
                    reqFTP.Method = System.Net.WebRequestMethods.Ftp.UploadFile
                    reqFTP.Credentials = New System.Net.NetworkCredential(objSettingsDto.FtpUserName, objSettingsDto.FtpPassword)
                    ' Passive, binary mode with no keep-alive suits a single one-off upload of any
                    ' file type over one connection.
                    reqFTP.UsePassive = True
                    reqFTP.UseBinary = True
                    reqFTP.KeepAlive = False
                    Dim localFile As String
                    localFile = sFilePath & orgname
                    Dim data() As Byte = Nothing
                    ' The file just saved by SaveAs is read back whole into memory, so the byte
                    ' array length equals the file length and becomes the FTP content length.
                    Using fstream As New FileStream(localFile, FileMode.OpenOrCreate)
                        ReDim data(CType(fstream.Length, Integer) - 1)
                        fstream.Read(data, 0, CType(fstream.Length, Integer))
                        fstream.Flush()
                        fstream.Close()
                    End Using
                    reqFTP.ContentLength = data.Length
                    Using dostream As System.IO.Stream = reqFTP.GetRequestStream()
                        dostream.Write(data, 0, data.Length)
                        dostream.Close()
                    End Using

                    ' Getting the response completes the upload; the response is closed straight
                    ' away because only success or failure matters here.
                    Dim ftpRes As System.Net.FtpWebResponse = reqFTP.GetResponse()
                    ftpRes.Close()

                    'Check if HOC_WEB_IMAGEPATH is filled or not
                    If IsDBNull(websitelink.Rows(0).Item(0)) Then
                        Throw New System.Exception("Field HOC_WEB_IMAGEPATH in hospital table is empty")
                    End If
                    ' Links are built as web base path / folder / stored name, so the anchor shows
                    ' the new file under the same name it has on the FTP server.
                    virtualPath = websitelink.Rows(0).Item(0).ToString()
                    'This path is for showing URL link
                    If folderName = ViewState("ProCDocs") Then
                        ImageFile.Visible = True
                        _a_file.HRef = String.Concat(virtualPath, "/", folderName, "/", orgname)
                        _a_file.InnerText = orgname
                    ElseIf (folderName = ViewState("ClaimDocs")) Then
                        _a_claim.Visible = True
                        ImgClaim.Visible = True
                        _a_claim.HRef = String.Concat(virtualPath, "/", folderName, "/", orgname)
                        _a_claim.InnerText = orgname
                    End If

                Catch ex As Net.WebException
                    ' FTP failures are logged here and rethrown, so the outer handler logs them
                    ' again and the function returns False.
                    Dim objExpLog As New GenFunction

                    objExpLog.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
                    Throw
                End Try
                'Check if HOC_WEB_IMAGEPATH is filled or not
                If IsDBNull(websitelink.Rows(0).Item(0)) Then
                    Throw New System.Exception("Feild HOC_WEB_IMAGEPATH in hospital table is empty")
                End If
                virtualPath = websitelink.Rows(0).Item(0).ToString()
                'This path is for showing URL link
                If folderName = ViewState("ProCDocs") Then
                    ' The procedure-document branch appends the stored name plus "~" to the
                    ' "items_app" list. The grid reload handler later removes names from that
                    ' list.
                    Me.ViewState("Weburl") = Me.lblFile.Value
                    Me.ViewState("items_app") += orgname & "~"
                    ImageFile.Visible = True
                    _a_file.Visible = True

                    Dim dtapp As New DataTable
                    Dim dtapp_update As New DataTable
                    Dim rw_app As DataRow
                    Dim sCounter_app As Integer = 0
                    Dim GridC_app As Integer = 0
                    ' The column order matters: the positional Rows.Add calls below fill these
                    ' columns in this order.
                    dtapp.Columns.Add("SlNo")
                    dtapp.Columns.Add("apprfile")
                    dtapp.Columns.Add("apprfilepath")
                    dtapp.Columns.Add("IQC_SLNO")
                    dtapp.Columns.Add("IDN_SEQUENCE")
                    dtapp.Columns.Add("IDN_QUERYSEQUENCE")

                    Dim dtprereq As DataTable
                    Dim dtprereq_view As DataTable
                    ' Existing attachments for the procedure come from the database by the "Slno"
                    ' query-string value. A missing "Slno" makes ToString throw, which the outer
                    ' handler logs before returning False.
                    dtprereq = objClsInsuranceBLL.GetInsuranceDetailsByProcedureId(Request.QueryString("Slno").ToString, "", "")
                    hdnPreReqStatus.Value = IIf(IsNothing(Request.QueryString("Status")) = True, "", Request.QueryString("Status"))
                    ' Single quotes in the status are doubled so the RowFilter expression stays
                    ' valid; only rows whose IDC_STATUS equals the current status are kept.
                    dtprereq.DefaultView.RowFilter = "IDC_STATUS = '" + Me.op_Status.Value.Replace("'", "''") + "' "
                    dtprereq_view = dtprereq.DefaultView.ToTable

                    If dtprereq_view.Rows.Count > 0 Then
                        For sCounter_app = 0 To dtprereq_view.Rows.Count - 1
                            rw_app = dtapp.NewRow()
                            rw_app("SlNo") = sCounter_app + 1
                            rw_app("apprfile") = dtprereq_view.Rows(sCounter_app).Item("apprfilepath").ToString
                            ' Database rows get links of the form base/rootfolder+patient
                            ' number/folder name from the hidden field/stored file path.
                            rw_app("apprfilepath") = virtualPath & "/" & rootfolder & Me.hdn_patientno.Value & "/" & hidFolderName.Value.Trim & "/" & dtprereq_view.Rows(sCounter_app).Item("apprfilepath")
                            rw_app("IQC_SLNO") = dtprereq_view.Rows(sCounter_app).Item("IQC_SLNO").ToString
                            rw_app("IDN_SEQUENCE") = dtprereq_view.Rows(sCounter_app).Item("IDN_SEQUENCE").ToString
                            rw_app("IDN_QUERYSEQUENCE") = dtprereq_view.Rows(sCounter_app).Item("IDN_QUERYSEQUENCE").ToString

                            rw_app.EndEdit()
                            dtapp.Rows.Add(rw_app)
                        Next

                        ' After the For loop above, sCounter_app equals the number of database
                        ' rows, so grid rows with a lower index are skipped and only rows after
                        ' them are copied. Copying stops at the first row whose hidden IQC_SLNO is
                        ' empty.
                        For GridC_app = sCounter_app To Me.grdfilelist.Rows.Count - 1
                            If CType(Me.grdfilelist.Rows(GridC_app).FindControl("hidIqcSlno"), HtmlInputHidden).Value <> String.Empty Then
                                rw_app = dtapp.NewRow()
                                rw_app("SlNo") = Me.grdfilelist.Rows(GridC_app).Cells(0).Text
                                rw_app("apprfile") = CType(Me.grdfilelist.Rows(GridC_app).FindControl("txtfilename"), HtmlInputText).Value
                                rw_app("apprfilepath") = CType(Me.grdfilelist.Rows(GridC_app).FindControl("hidfilepath"), HtmlInputHidden).Value
                                rw_app("IQC_SLNO") = CType(Me.grdfilelist.Rows(GridC_app).FindControl("hidIqcSlno"), HtmlInputHidden).Value
                                rw_app("IDN_SEQUENCE") = CType(Me.grdfilelist.Rows(GridC_app).FindControl("hidseq"), HtmlInputHidden).Value
                                rw_app("IDN_QUERYSEQUENCE") = CType(Me.grdfilelist.Rows(GridC_app).FindControl("hid_qseq"), HtmlInputHidden).Value
                                rw_app.EndEdit()
                                dtapp.Rows.Add(rw_app)
                            Else
                                Exit For
                            End If
                        Next
                        ' GridC_app holds the index where copying stopped, or the grid row count
                        ' if it ran to the end, so two copied rows give the new entry SlNo 3. The
                        ' five values fill the first five columns, with IDN_SEQUENCE set to "" and
                        ' IDN_QUERYSEQUENCE left empty.
                        dtapp.Rows.Add(GridC_app + 1, orgname, virtualPath & "/" & folderName & "/" & orgname, Me.grdProcDetls.DataKeys(0).Values(0).ToString, "")
                        ' Merging into the empty table copies both the schema and the rows before
                        ' the grid is rebound.
                        dtapp_update.Merge(dtapp)
                        Me.grdfilelist.DataSource = dtapp_update
                        Me.grdfilelist.DataBind()
                        RunScript("$('#ImageFile').show();", False)
                        ImageFile.Visible = True
                        ImageFile.Style("display") = "normal"
                        ' The hidden flag is set to "4" whenever the procedure grid has rows. The
                        ' reload handler clears it when the grid becomes empty.
                        Me.hdnCheckFileUploaded2.Value = "4"
                    Else
                        ' With no database rows for the status, the list is rebuilt only from the
                        ' grid rows already posted back, stopping at the first row with an empty
                        ' IQC_SLNO.
                        For GridC_app = 0 To Me.grdfilelist.Rows.Count - 1
                            If CType(Me.grdfilelist.Rows(GridC_app).FindControl("hidIqcSlno"), HtmlInputHidden).Value <> String.Empty Then
                                rw_app = dtapp.NewRow()
                                rw_app("SlNo") = Me.grdfilelist.Rows(GridC_app).Cells(0).Text
                                rw_app("apprfile") = CType(Me.grdfilelist.Rows(GridC_app).FindControl("txtfilename"), HtmlInputText).Value
                                rw_app("apprfilepath") = CType(Me.grdfilelist.Rows(GridC_app).FindControl("hidfilepath"), HtmlInputHidden).Value
                                rw_app("IQC_SLNO") = CType(Me.grdfilelist.Rows(GridC_app).FindControl("hidIqcSlno"), HtmlInputHidden).Value
                                rw_app("IDN_SEQUENCE") = CType(Me.grdfilelist.Rows(GridC_app).FindControl("hidseq"), HtmlInputHidden).Value
                                rw_app("IDN_QUERYSEQUENCE") = CType(Me.grdfilelist.Rows(GridC_app).FindControl("hid_qseq"), HtmlInputHidden).Value
                                rw_app.EndEdit()
                                dtapp.Rows.Add(rw_app)
                            Else
                                Exit For
                            End If
                        Next
                        ' The new upload goes after the copied rows, for example SlNo 1 when the
                        ' grid was empty, since GridC_app stays 0 when the loop does not run.
                        dtapp.Rows.Add(GridC_app + 1, orgname, virtualPath & "/" & folderName & "/" & orgname, Me.grdProcDetls.DataKeys(0).Values(0).ToString, "")
                        dtapp_update.Merge(dtapp)
                        Me.grdfilelist.DataSource = dtapp_update
                        Me.grdfilelist.DataBind()
                        RunScript("$('#ImageFile').show();", False)
                        ImageFile.Visible = True
                        ImageFile.Style("display") = "normal"
                        Me.hdnCheckFileUploaded2.Value = "4"
                    End If
                ElseIf (folderName = ViewState("ClaimDocs")) Then
                    Me.ViewState("Weburlreplcd") = Me.lblClaim.Value
                    _a_claim.Visible = True
                    ImgClaim.Visible = True
                    Dim objclDt As New DataTable
                    Dim objclDtU As New DataTable
                    Dim objrow As DataRow
                    Dim cnt As Integer = 0
                    ' The claim branch replaces the "items" list with this single name plus "~",
                    ' unlike the procedure branch, which appends.
                    ViewState("items") = orgname & "~"
                    'showing grid design bind data in grid
                    objclDt.Columns.Add("SlNo")
                    objclDt.Columns.Add("sfpath")
                    objclDt.Columns.Add("sfilepath")
                    objclDt.Columns.Add("IQC_SLNO")
                    objclDt.Columns.Add("pdnslno")


                    ' Claim rows already on the page are copied in order until the first row whose
                    ' hidden IQC_SLNO is empty. Their serial numbers are kept as shown.
                    For cnt = 0 To Me.gridclaimfile_list.Rows.Count - 1
                        If CType(Me.gridclaimfile_list.Rows(cnt).FindControl("hidIqcSlno_cl"), HtmlInputHidden).Value <> String.Empty Then
                            objrow = objclDt.NewRow()
                            objrow("SlNo") = Me.gridclaimfile_list.Rows(cnt).Cells(0).Text
                            objrow("sfpath") = CType(Me.gridclaimfile_list.Rows(cnt).FindControl("txt_cl_filename"), HtmlInputText).Value
                            objrow("sfilepath") = CType(Me.gridclaimfile_list.Rows(cnt).FindControl("hid_cl_filepath"), HtmlInputHidden).Value
                            objrow("IQC_SLNO") = CType(Me.gridclaimfile_list.Rows(cnt).FindControl("hidIqcSlno_cl"), HtmlInputHidden).Value
                            objrow("pdnslno") = CType(Me.gridclaimfile_list.Rows(cnt).FindControl("hidseq_cl"), HtmlInputHidden).Value
                            objrow.EndEdit()
                            objclDt.Rows.Add(objrow)
                        Else
                            Exit For
                        End If
                    Next

                    ' The new claim file gets SlNo cnt + 1 and the first procedure row's data key
                    ' as its IQC_SLNO. This needs grdProcDetls to have at least one bound row, or
                    ' the outer handler logs an error and returns False.
                    objclDt.Rows.Add(cnt + 1, orgname, virtualPath & "/" & folderName & "/" & orgname, Me.grdProcDetls.DataKeys(0).Values(0).ToString, "")
                    objclDtU.Merge(objclDt)
                    Me.gridclaimfile_list.DataSource = objclDtU
                    Me.gridclaimfile_list.DataBind()
                    ImgClaim.Visible = True

                End If
                ' The local path of the stored file is kept in ViewState so later steps on this
                ' page can find the saved copy.
                ViewState("Pathforsent") = sFilePath & orgname
                blnSaveStatus = True
            Else
                blnSaveStatus = False
            End If
        Catch ex As Exception
            Dim objExpLog As New GenFunction

            objExpLog.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

            blnSaveStatus = False
        End Try
        Return blnSaveStatus

    End Function

    ''' <summary>
    ''' Both reload buttons refresh the whole page content in the same way.
    ''' </summary>
    Protected Sub btnreload_cl_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnreload_cl.ServerClick
        LoadPageContent()
    End Sub

    Protected Sub btnreload_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnreload.ServerClick
        LoadPageContent()
    End Sub

    Protected Sub btnreload_opstatus_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnreload_opstatus.ServerClick
        LoadPageContent_opstatus()
    End Sub

    ''' <summary>
    ''' Rebuilds the claim grid from the rows still on the page, dropping rows whose hidden IQC_SLNO
    ''' is empty and numbering the rest from 1. Then the removed attachment's name is taken out of
    ''' the "items" list.
    ''' </summary>
    Protected Sub btngrdreload_cl_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btngrdreload_cl.ServerClick
        Dim Filearray() As String
        Dim Filearraycount As Integer
        Dim itemlist As String

        Dim objclDt As New DataTable
        Dim objrow As DataRow
        Dim GridC As Integer

        Dim cnt As Integer = 1
        GridC = 0
        objclDt.Columns.Add("SlNo")
        objclDt.Columns.Add("sfpath")
        objclDt.Columns.Add("sfilepath")
        objclDt.Columns.Add("IQC_SLNO")
        objclDt.Columns.Add("pdnslno")

        ' Unlike the upload path, this loop skips empty rows instead of stopping at them, so gaps
        ' left by removed rows are closed.
        For GridC = 0 To Me.gridclaimfile_list.Rows.Count - 1
            If CType(Me.gridclaimfile_list.Rows(GridC).FindControl("hidIqcSlno_cl"), HtmlInputHidden).Value <> String.Empty Then
                objrow = objclDt.NewRow()
                objrow("SlNo") = cnt
                objrow("sfpath") = CType(Me.gridclaimfile_list.Rows(GridC).FindControl("txt_cl_filename"), HtmlInputText).Value
                objrow("sfilepath") = CType(Me.gridclaimfile_list.Rows(GridC).FindControl("hid_cl_filepath"), HtmlInputHidden).Value
                objrow("IQC_SLNO") = CType(Me.gridclaimfile_list.Rows(GridC).FindControl("hidIqcSlno_cl"), HtmlInputHidden).Value
                objrow("pdnslno") = CType(Me.gridclaimfile_list.Rows(GridC).FindControl("hidseq_cl"), HtmlInputHidden).Value
                objrow.EndEdit()
                objclDt.Rows.Add(objrow)
                cnt = cnt + 1
            End If
        Next

        Me.gridclaimfile_list.DataSource = objclDt
        Me.gridclaimfile_list.DataBind()
        Me.ViewState("Weburlreplcd") = ""
        ' The claim icon and the hidden flag "3" follow whether any rows remain. An empty grid
        ' hides the icon and clears the flag.
        If Me.gridclaimfile_list.Rows.Count > 0 Then
            ImgClaim.Style("display") = "normal"
            Me.hdnCheckFileUploaded1.Value = "3"
        Else
            ImgClaim.Style("display") = "none"
            Me.hdnCheckFileUploaded1.Value = ""
        End If


        Dim str = ""
        Dim patno() As String
        ' The patient number is the text before the first "/" in the patient label, for example
        ' "P100" from "P100 / Name".
        patno = CType(divLbl_pId.InnerText, String).Split("/")

        Dim objClsInsuranceBLL As New InsuranceBLL
        Dim websitelink As DataTable = objClsInsuranceBLL.Getweblink()
        'Check if HOC_WEB_IMAGEPATH is filled or not
        If IsDBNull(websitelink.Rows(0).Item(0)) Then
            Throw New System.Exception("Field HOC_WEB_IMAGEPATH in hospital table is empty")
        End If
        Dim virtualPath As String = websitelink.Rows(0).Item(0).ToString()
        Me.hidFolderName.Value = "Claimform"

        Dim PatientDocs As String
        PatientDocs = System.Configuration.ConfigurationManager.AppSettings("PatientFileFolder")

        ' A missing setting falls back to "PatientDocs/", an empty setting means no prefix, and
        ' any other value gets a trailing "/" added.
        If IsNothing(PatientDocs) Then
            PatientDocs = "PatientDocs/"
        ElseIf String.IsNullOrEmpty(PatientDocs) Then
            PatientDocs = ""
        Else
            PatientDocs = PatientDocs & "/"
        End If

        ' This builds a relative folder path such as "PatientDocs/P100/Claimform/".
        str = String.Concat(PatientDocs, patno(0).Trim, "/", Me.hidFolderName.Value.Trim, "/")
        Dim fst As String = ""

        itemlist = CStr(Me.ViewState("items"))
        If itemlist <> "" Then
            ' The list ends with "~", so splitting "a~b~" gives "a", "b" and a trailing empty
            ' entry. That is why the loop stops at Length - 2.
            Filearray = itemlist.Split("~")

            Filearraycount = Filearray.Length
            For cnt = 0 To Filearraycount - 2

                ' Removing "a" from "a~b~" skips "a" and writes back "b~". Removing the only entry
                ' from "a~" matches at index 0, which is also the last index, so the list is
                ' cleared. Every name that does not match is written back in its original order.
                If Filearray(cnt) = hidattachfname_claim.Value Then
                    If cnt = 0 And cnt = Filearraycount - 2 Then
                        Me.ViewState("items") = ""
                    End If
                Else

                    fst = fst + Filearray(cnt) + "~"

                    Me.ViewState("items") = fst
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Does the same as the claim reload for the procedure-request grid: it keeps rows with a
    ''' non-empty IQC_SLNO, renumbers them from 1 and drops the removed name from "items_app".
    ''' </summary>
    Protected Sub btngrdreload_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btngrdreload.ServerClick
        Dim Filearray() As String
        Dim Filearraycount As Integer
        Dim itemlist As String

        Dim objclDt As New DataTable
        Dim objrow As DataRow
        Dim GridC As Integer

        Dim cnt As Integer = 1
        GridC = 0
        objclDt.Columns.Add("SlNo")
        objclDt.Columns.Add("apprfile")
        objclDt.Columns.Add("apprfilepath")
        objclDt.Columns.Add("IQC_SLNO")
        objclDt.Columns.Add("IDN_SEQUENCE")
        objclDt.Columns.Add("IDN_QUERYSEQUENCE")

        ' Empty rows are skipped, not treated as the end, so the rebuilt grid has no gaps and SlNo
        ' follows the kept rows: 1, 2, 3.
        For GridC = 0 To Me.grdfilelist.Rows.Count - 1
            If CType(Me.grdfilelist.Rows(GridC).FindControl("hidIqcSlno"), HtmlInputHidden).Value <> String.Empty Then

                objrow = objclDt.NewRow()
                objrow("SlNo") = cnt
                objrow("apprfile") = CType(Me.grdfilelist.Rows(GridC).FindControl("txtfilename"), HtmlInputText).Value
                objrow("apprfilepath") = CType(Me.grdfilelist.Rows(GridC).FindControl("hidfilepath"), HtmlInputHidden).Value
                objrow("IQC_SLNO") = CType(Me.grdfilelist.Rows(GridC).FindControl("hidIqcSlno"), HtmlInputHidden).Value
                objrow("IDN_SEQUENCE") = CType(Me.grdfilelist.Rows(GridC).FindControl("hidseq"), HtmlInputHidden).Value
                objrow("IDN_QUERYSEQUENCE") = CType(Me.grdfilelist.Rows(GridC).FindControl("hid_qseq"), HtmlInputHidden).Value

                objrow.EndEdit()
                objclDt.Rows.Add(objrow)
                cnt = cnt + 1
            End If
        Next

        Me.grdfilelist.DataSource = objclDt
        Me.grdfilelist.DataBind()
        Me.ViewState("Weburlreplcd") = ""
        ' The file icon and the flag "4" are shown only while rows remain, which matches the flag
        ' set after a procedure upload.
        If Me.grdfilelist.Rows.Count > 0 Then
            ImageFile.Style("display") = "normal"
            Me.hdnCheckFileUploaded2.Value = "4"
        Else
            ImageFile.Style("display") = "none"
            Me.hdnCheckFileUploaded2.Value = ""
        End If

        Dim str = ""
        Dim patno() As String
        patno = CType(divLbl_pId.InnerText, String).Split("/")
        Dim objClsInsuranceBLL As New InsuranceBLL
        Dim websitelink As DataTable = objClsInsuranceBLL.Getweblink()
        'Check if HOC_WEB_IMAGEPATH is filled or not
        If IsDBNull(websitelink.Rows(0).Item(0)) Then
            Throw New System.Exception("Field HOC_WEB_IMAGEPATH in hospital table is empty")
        End If
        Dim virtualPath As String = websitelink.Rows(0).Item(0).ToString()
        ' The folder name field is switched to "ProcedureRequest" here, while the claim reload
        ' sets "Claimform", so later link building uses whichever grid was reloaded last.
        Me.hidFolderName.Value = "ProcedureRequest"

        Dim PatientDocs As String
        PatientDocs = System.Configuration.ConfigurationManager.AppSettings("PatientFileFolder")

        If IsNothing(PatientDocs) Then
            PatientDocs = "PatientDocs/"
        ElseIf String.IsNullOrEmpty(PatientDocs) Then
            PatientDocs = ""
        Else
            PatientDocs = PatientDocs & "/"
        End If

        str = String.Concat(PatientDocs, patno(0).Trim, "/", Me.hidFolderName.Value.Trim, "/")
        Dim fst As String = ""

        itemlist = CStr(Me.ViewState("items_app"))
        If itemlist <> "" Then
            ' The trailing "~" gives an empty last entry, so only indexes 0 through Length - 2
            ' hold names.
            Filearray = itemlist.Split("~")

            Filearraycount = Filearray.Length
            For cnt = 0 To Filearraycount - 2

                ' A matching name is left out. If it was the only name, "items_app" is cleared,
                ' because no non-matching entry is left to write back.
                If Filearray(cnt) = hidattachfname_app.Value Then
                    If cnt = 0 And cnt = Filearraycount - 2 Then
                        Me.ViewState("items_app") = ""
                    End If
                Else

                    fst = fst + Filearray(cnt) + "~"

                    Me.ViewState("items_app") = fst
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Creates folder_name under the FTP root. When the parent path is missing, it first creates
    ''' patientfolder and then tries again. Returns True on success or when the server refuses with
    ''' 550 for any other reason, which the caller treats as an existing folder.
    ''' </summary>
    Private Function FolderCreate(ByVal folder_name As String, ByVal userName As String, ByVal pass As String, ByVal ftpPath As String, ByVal patientfolder As String) As Boolean

        Try
            'create the request for the path the forlder is to be created in the FTp server
            Dim ftpPath1 As String = ftpPath + "/" + folder_name
            ' The directory request targets root "/" folder_name. folder_name may contain a nested
            ' path whose first part is the patient folder.
            Dim ftpRequest As System.Net.FtpWebRequest = System.Net.FtpWebRequest.Create(ftpPath1)
            ftpRequest.Credentials = New System.Net.NetworkCredential(userName, pass)
            ftpRequest.Method = System.Net.WebRequestMethods.Ftp.MakeDirectory
            ftpRequest.KeepAlive = False
            'send the request for the folder create
            Dim ftpRes As System.Net.FtpWebResponse = ftpRequest.GetResponse()
            'close the response
            ftpRes.Close()
        Catch ex As Net.WebException
            ' The FTP status and description are only available from the response attached to the
            ' exception, which can be Nothing, for example on connection failures.
            Dim resp As System.Net.FtpWebResponse = CType(ex.Response, System.Net.FtpWebResponse)
            If resp IsNot Nothing Then resp.Close()
            If resp IsNot Nothing AndAlso resp.StatusCode = System.Net.FtpStatusCode.ActionNotTakenFileUnavailable Then
                '550 means Requested action not taken. File unavailable (e.g., file not found, no access).
                'If folder does not exist create
                If InStr(resp.StatusDescription, "The system cannot find the path specified") > 0 Then
                    Dim createstatus As Boolean
                    ' The check folder_name <> patientfolder stops endless recursion: if the
                    ' patient folder itself cannot be created, the result is False instead of
                    ' another call.
                    createstatus = folder_name <> patientfolder AndAlso FolderCreate(patientfolder, userName, pass, ftpPath, patientfolder)
                    If createstatus = True Then
                        ' After the patient folder exists, the original folder is tried once more.
                        ' If that retry fails, control falls through to the logging below and
                        ' returns False.
                        If FolderCreate(folder_name, userName, pass, ftpPath, patientfolder) Then
                            Return True
                        End If
                    Else
                        Return False
                    End If
                Else
                    Return True
                End If
            End If
            If resp IsNot Nothing Then resp.Close()
            Dim objExpLog As New GenFunction
            ' Every WebException not handled by the early returns above is logged before returning
            ' False, so the caller skips the upload.
            objExpLog.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return False
        End Try
        Return True
    End Function

End Class
