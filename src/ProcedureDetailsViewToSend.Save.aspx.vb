' Saves a procedure-request decision and reports the outcome to the browser through RunScript
' calls. When op_Status is "S", each row of grdProcDetls is sent through
' InsuranceBLL.SendProcedureRequest, after an eAuthorization check if the clinic, insurer and TPA
' flags call for it. The handler then fills an HTML mail template once per hospital record and
' mails each matching TPA or insurance contact returned by GetInsurancebyname. When op_Status is
' "I" or "E", an internal query ask or reply is recorded through SaveQueryLog instead. Hidden
' fields, Session and ViewState ("items", "items_app", "Pathforsent") carry the values each path
' needs, and any exception is logged through GenFunction and shown as a generic failure.
Imports System.Data.SqlClient
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text
Imports System.Configuration
Imports System.Globalization
Imports System.Net.Mail
Imports System.Reflection

Partial Public Class NS_DischargeRequest
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Nothing is returned; every outcome is a client script. An early Exit Sub shows a warning and
    ''' leaves the calling dialog open so the user can correct the input, while success closes the
    ''' parent dialog and clicks the parent's btnShow.
    ''' </summary>
    Protected Sub SaveButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btSave.Click
        Try
            ' The hospital list is loaded before any status check, using a Criteria filled by
            ' GetCriteria. It drives the mail loop, so an empty list sends no mail even though the
            ' procedure requests are still saved.
            Dim bll As New InsuranceBLL()
            Dim hospital As New List(Of HospitalDto)
            Dim hbll As New HospitalBLL
            Dim criteriaObj As New Criteria
            criteriaObj.GetCriteria()
            hospital = hbll.Retrieve(criteriaObj)
            Dim mail As New MailMessage
            Dim messages As String = ""
            Dim priflag As Boolean = False
            Dim mailBody As String = ""
            Dim dt As New DataTable
            ' Only dt.Rows(0)(0) is read later, and only when ViewState("Pathforsent") is set.
            ' There a DBNull cell throws, so the handler ends in the catch block after the
            ' requests have already been saved.
            dt = bll.Getweblink()
            Dim genF As New GenFunction
            ' An empty lblClaim or lblFile blanks the matching ViewState URL key, so a value kept
            ' from an earlier postback does not survive once its field is empty.
            If lblClaim.Value = "" Then
                ViewState("Weburlreplcd") = ""
            End If
            If lblFile.Value = "" Then
                ViewState("Weburl") = ""
            End If
            If op_Status.Value = "S" Then
                ' An outstanding internal query (hdnPreReqStatus "I") blocks sending. The remarks
                ' box is cleared and the user must post a reply before the request can go out.
                If hdnPreReqStatus.Value = "I" And op_Status.Value <> "E" Then
                    RunScript("ShowError('Warning','Please enter internal query reply for corresponding internal query ask');LoadQuery();", False)
                    txtRemarks.Value = ""
                    op_Status.Focus()
                    Exit Sub
                End If
                ' i counts rows whose SendProcedureRequest returned False and decides the final
                ' success or error message. c is reused later as the loop variable in the
                ' insurance recipient branch.
                Dim i As Integer = 0
                Dim c As Integer = 0
                Dim result As Boolean
                Dim rowindx As Integer
                If grdProcDetls.Rows.Count > 0 Then
                    Dim eauth As New InsEAuthorsation
                    Dim fileval As String
                    ' The e-authorization flags are looked up by the hospital code held in Session
                    ' together with the insurer code and the TPA code from hidden fields.
                    eauth = bll.EauthFlag(Session("hoCode"), hdn_incode.Value, hdn_tpacode.Value)
                    ' ClinicFlag must be "Y". An insurer or TPA flag only counts when its code is
                    ' present, because an empty code makes IIf yield "Y". For example, with
                    ' hdn_incode "", hdn_tpacode set, ClinicFlag "Y" and TPAFlag "Y", this branch
                    ' is taken even if InsuranceFlag is "N".
                    If eauth.ClinicFlag = "Y" And IIf(hdn_incode.Value = "", "Y", eauth.InsuranceFlag) = "Y" And IIf(hdn_tpacode.Value = "", "Y", eauth.TPAFlag) = "Y" Then
                        ' Remarks are mandatory only on the e-authorization path. The other path
                        ' sends the requests with whatever remarks are present, including none.
                        If txtRemarks.Value.Trim = "" Then
                            RunScript("ShowError('Warning','Please enter remarks.');LoadQuery();", False)
                            Exit Sub
                        Else
                            ' The messages string goes to eAuthorization and then to every
                            ' SendProcedureRequest call on this path. The non-e-authorization path
                            ' passes an empty string in its place.
                            If Me.eAuthorization(hdn_vslno.Value, hdn_patientno.Value, hdn_doctor.Value, messages) = True Then
                                ' Each grid row is one procedure request. Its key is
                                ' DataKeys(row).Values(0), and its file name comes from the row's
                                ' hdn_procfilename hidden input.
                                For index = 0 To grdProcDetls.Rows.Count - 1 Step 1
                                    rowindx = index
                                    fileval = CType(grdProcDetls.Rows(rowindx).FindControl("hdn_procfilename"), System.Web.UI.HtmlControls.HtmlInputHidden).Value
                                    ' Single quotes in the remarks are doubled before being handed
                                    ' on. The patient reference is the IP number for inpatients
                                    ' and hdn_vsc_slno otherwise. priflag is False only for the
                                    ' first row's call.
                                    result = bll.SendProcedureRequest(grdProcDetls.DataKeys(rowindx).Values(0).ToString(), txtRemarks.Value.Replace("'", "''"), Session("UserCode"), ViewState("items"), hdn_pattype.Value, IIf(hdn_pattype.Value = "IP", hdnIPNo.Value, hdn_vsc_slno.Value), hdn_doctor.Value, fileval, messages, priflag)
                                    ' A failed row does not stop the loop. It is counted in i and
                                    ' logged with its key and the request URL, and the later rows
                                    ' are still sent.
                                    If result = False Then
                                        i = i + 1
                                        genF.AddToLogFile("Method Name : " & MethodBase.GetCurrentMethod().Name & " , SLNO : " & grdProcDetls.DataKeys(rowindx).Values(0).ToString() & " Exception Path : " & Request.RawUrl, Nothing, "", "")
                                    End If
                                    ' With three rows, the priflag values passed are False, True
                                    ' and True, so only the first request of this save sees False.
                                    priflag = True
                                Next
                            Else
                                ' If eAuthorization returns False, the handler stops before any
                                ' row is sent and before any mail is built.
                                RunScript("ShowError('Warning','Eauthorization failed. please check the settings.');LoadQuery();", False)
                                Exit Sub
                            End If
                        End If

                    Else
                        ' This is the same row loop without e-authorization. It passes "" where
                        ' the other path passes messages, and it has no remarks check.
                        For index = 0 To grdProcDetls.Rows.Count - 1 Step 1
                            rowindx = index
                            fileval = CType(grdProcDetls.Rows(rowindx).FindControl("hdn_procfilename"), System.Web.UI.HtmlControls.HtmlInputHidden).Value
                            result = bll.SendProcedureRequest(grdProcDetls.DataKeys(rowindx).Values(0).ToString(), txtRemarks.Value.Replace("'", "''"), Session("UserCode"), ViewState("items"), hdn_pattype.Value, IIf(hdn_pattype.Value = "IP", hdnIPNo.Value, hdn_vsc_slno.Value), hdn_doctor.Value, fileval, "", priflag)
                            If result = False Then
                                i = i + 1
                                genF.AddToLogFile("Method Name : " & MethodBase.GetCurrentMethod().Name & " , SLNO : " & grdProcDetls.DataKeys(rowindx).Values(0).ToString() & " Exception Path : " & Request.RawUrl, Nothing, "", "")
                            End If
                            priflag = True
                        Next
                    End If
                    ' One mail pass is made for each hospital record returned.
                    For Each hospDto As HospitalDto In hospital
                        ' The mail loop runs before the i check at the end, so mail still goes out
                        ' when some rows failed. An empty server address is replaced in the
                        ' hospital DTO itself with a built-in default host.
                        If ((hospDto.mailserverip = "")) Then
                            hospDto.mailserverip = "smtp.gmail.com"
                        End If
                        ' A hospital with no sender address gets a built-in sender, a password
                        ' read from the FallbackMailPassword app setting, and SSL switched on.
                        If (hospDto.flashmail = "") Then
                            hospDto.flashmail = "hospital.mailer@mail.example"
                            hospDto.mailidpwd = ConfigurationManager.AppSettings("FallbackMailPassword")
                            hospDto.sslenable = 1
                        End If
                        ' The priority label reads "priority / patient type". For example,
                        ' "High  /  OP" gives primsg "High" and patientType "OP".
                        ' Only the first two parts are used, and text with no "/" throws when
                        ' reading splitpri(1).
                        Dim pritxt As String = divLbl_priority.InnerText.Trim
                        Dim splitpri As String() = pritxt.Split("/")
                        Dim primsg As String = splitpri(0)
                        Dim patientType As String = splitpri(1)
                        ' The template is read again on every hospital pass, and mailBody is reset
                        ' first, so placeholders replaced for one hospital are present again for
                        ' the next.
                        Dim copyfilePath As String = Server.MapPath("~/Insurance/html/InsuranceRequestSentMailPattern.htm")
                        Dim templateFile As FileInfo = New FileInfo(copyfilePath)
                        Dim strRead As StreamReader = templateFile.OpenText()
                        mailBody = ""
                        ' HtmlDecode turns any entity-encoded markup in the template file into
                        ' real tags before the placeholders are replaced.
                        mailBody = Server.HtmlDecode(strRead.ReadToEnd())
                        strRead.Close()
                        ' Builds a ten-column header row and a single data row numbered 1 from the
                        ' page's label divs. Their InnerText is concatenated into the markup as it
                        ' stands.
                        Dim strbuilder As StringBuilder = New StringBuilder()
                        strbuilder.AppendLine("<table class='TableData' cellspacing='0' cellpadding='4' style='width:100%;'>")
                        strbuilder.AppendLine("<tr  style='vertical-align: middle;height:40px'>")
                        strbuilder.AppendLine("<td height='30'  style='width:5%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                        strbuilder.AppendLine("<strong style='float:left'>")
                        strbuilder.AppendLine("Sl#</strong></td>")
                        strbuilder.AppendLine("<td height='30'  style='width:12%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                        strbuilder.AppendLine("<strong style='float:left'>")
                        strbuilder.AppendLine("Policy No</strong></td>")
                        strbuilder.AppendLine("<td height='30'  style='width:12%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                        strbuilder.AppendLine("<strong style='float:left'>")
                        strbuilder.AppendLine("Patient No</strong></td>")
                        strbuilder.AppendLine("<td height='25'  style='color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                        strbuilder.AppendLine("<strong style='float:left'>")
                        strbuilder.AppendLine("Patient Name </strong></td>")
                        strbuilder.AppendLine("<td height='25'  style='width:15%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                        strbuilder.AppendLine("<strong style='float:left'>")
                        strbuilder.AppendLine("Type</strong></td>")
                        strbuilder.AppendLine("<td style='width:8%;text-align:left;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                        strbuilder.AppendLine("TPA</strong></td>")
                        strbuilder.AppendLine("<td style='width:8%;text-align:left;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                        strbuilder.AppendLine("Insurance</strong></td>")
                        strbuilder.AppendLine("<td style='width:12%;text-align:right;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                        strbuilder.AppendLine("Doctor</strong></td>")
                        strbuilder.AppendLine("<td style='width:12%;text-align:right;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                        strbuilder.AppendLine("Req. Date</strong></td>")
                        strbuilder.AppendLine("<td style='width:12%;text-align:right;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                        strbuilder.AppendLine("Priority</strong></td>")
                        strbuilder.AppendLine("</tr>")
                        strbuilder.AppendLine("<tr>")
                        strbuilder.AppendLine("<td class='TableData' style='width:5%;text-align:left'>1</td>")
                        strbuilder.AppendLine("<td class='TableData'style='width:12%;white-space:normal;' >" + Me.divLbl_PolicyNo.InnerText + "</td>")
                        strbuilder.AppendLine("<td class='TableData'style='white-space:normal;' >" + Me.divLbl_pId.InnerText + "</td>")
                        strbuilder.AppendLine("<td class='TableData'style='white-space:normal;' >" + Me.divLbl_PatientName.InnerText + "</td>")
                        strbuilder.AppendLine("<td class='TableData'style='width:15%;white-space:normal;' >" + patientType + "</td>")
                        strbuilder.AppendLine("<td class='TableData'style='width:8%;white-space:normal;' >" + Me.divLbl_TpaName.InnerText + "</td>")
                        strbuilder.AppendLine("<td class='TableData'style='width:8%;white-space:normal;' >" + Me.divLbl_InsComp.InnerText + "</td>")
                        strbuilder.AppendLine("<td class='TableData'style='text-align:right;width:12%;white-space:normal;' >" + Me.divLbl_DocName.InnerText + "</td>")
                        strbuilder.AppendLine("<td class='TableData'style='text-align:right;width:12%;white-space:normal;' >" + Me.divLbl_reqDate.InnerText + "</td>")
                        strbuilder.AppendLine("<td class='TableData'style='text-align:right;width:12%;white-space:normal;' >" + primsg + "</td>")
                        strbuilder.AppendLine("</tr>")
                        strbuilder.AppendLine("</table>")
                        Dim contentLiteral As Literal = New Literal()
                        contentLiteral.Text = strbuilder.ToString()
                        Dim renderBuilder As StringBuilder = New StringBuilder()
                        Dim renderWriter As StringWriter = New StringWriter(renderBuilder)
                        Dim htmlWriter As HtmlTextWriter = New HtmlTextWriter(renderWriter)
                        ' A Literal renders its Text as it stands, so summaryTable holds the same
                        ' markup as strbuilder.
                        contentLiteral.RenderControl(htmlWriter)
                        Dim summaryTable As String = renderBuilder.ToString()
                        mail.IsBodyHtml = True
                        ' Placeholders are filled in by plain text replacement. Address parts
                        ' "A1", "A2", "A3" and "A4" become "A1, A2A3, A4", because parts two and
                        ' three are joined with no separator.
                        mailBody = Replace(mailBody, "[Head]", "Procedure Requested Details")
                        mailBody = Replace(mailBody, "[INSURANCE]", hospDto.HospitalName)
                        mailBody = Replace(mailBody, "[INSURANCEADDRESS]", hospDto.HospitalAddress1 & ", " & hospDto.HospitalAddress2 & hospDto.HospitalAddress3 & ", " & hospDto.HospitalAddress4)
                        ' [Date] uses the current culture's month abbreviation. [PrintDate] is
                        ' formatted with InvariantCulture as day/month/year with a 12-hour time
                        ' and AM/PM.
                        mailBody = Replace(mailBody, "[Date]", DateTime.Today.Date.ToString("dd/MMM/yyyy"))
                        mailBody = mailBody.Replace("[Content1]", summaryTable)
                        mailBody = mailBody.Replace("[PrintDate]", System.DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                        Dim ds As New DataTable
                        Dim tpaemail As String = ""
                        ' A non-blank TPA name picks the TPA contacts, and only rows with TYPE "T"
                        ' are used. The insurance company name is looked up only when the TPA
                        ' label is blank.
                        If divLbl_TpaName.InnerText.Trim <> "" Then
                            ds = bll.GetInsurancebyname(divLbl_TpaName.InnerText.Trim)
                            If ds.Rows.Count > 0 Then
                                For q = 0 To ds.Rows.Count - 1
                                    Dim tpaaddress As String
                                    ' The address block is NAME and ADD1, followed by ADD2 and
                                    ' PHNO when non-empty, joined with <br/> for the HTML body.
                                    If ds.Rows(q)("TYPE").ToString = "T" Then
                                        tpaaddress = ds.Rows(q)("NAME").ToString & "<br/>" & ds.Rows(q)("ADD1").ToString
                                        If ds.Rows(q)("ADD2").ToString <> "" Then
                                            tpaaddress = tpaaddress & "<br/>" & ds.Rows(q)("ADD2").ToString
                                        End If
                                        If ds.Rows(q)("PHNO").ToString <> "" Then
                                            tpaaddress = tpaaddress & "<br/>" & ds.Rows(q)("PHNO").ToString
                                        End If
                                        ' tpaemail is reset for each row, so a row with an empty
                                        ' EMAILID raises the alert below.
                                        tpaemail = ""
                                        If ds.Rows(q)("EMAILID").ToString <> "" Then
                                            tpaemail = ds.Rows(q)("EMAILID").ToString
                                        End If
                                        ' Only the first matching row finds the [Address]
                                        ' placeholder. With two "T" rows, both mails carry the
                                        ' first row's address, because the second replacement
                                        ' finds nothing left to replace.
                                        mailBody = Replace(mailBody, "[Address]", tpaaddress)
                                        ' EMAILREQ "N" means no mail is sent for this contact row.
                                        If (ds.Rows(q)("EMAILREQ").ToString = "N") Then
                                            mail.Dispose()
                                        Else
                                            ' Each send gets a new message, so no earlier row's
                                            ' disposal, recipients or attachments carry over.
                                            mail = New MailMessage
                                            mail.IsBodyHtml = True
                                            mail.Subject = " Procedure Requested Details"
                                            mail.Body = mailBody
                                            mail.From = New MailAddress(hospDto.flashmail)
                                            ' A contact with no EMAILID gets a browser alert
                                            ' instead of a mail. The script is registered under
                                            ' the fixed key "Email ID", so ASP.NET emits it once
                                            ' per response however many rows hit this case.
                                            If tpaemail = "" Then
                                                Dim popupScript As String = "<script type='text/javascript'>alert('Email id is not entered for the insurance');</script>"
                                                ClientScript.RegisterStartupScript(Me.GetType(), "Email ID", popupScript, False)
                                                mail.Dispose()
                                            Else
                                                mail.[To].Add(tpaemail)
                                                ' The logo is attached with ContentId
                                                ' "HospitalLogo.png" so the HTML body can reference
                                                ' it through a cid: link.
                                                Dim Paths As String = Server.MapPath("~/img/HospitalLogo.png")
                                                Dim imagepath As Attachment = New System.Net.Mail.Attachment(Paths)
                                                imagepath.ContentId = "HospitalLogo.png"
                                                mail.Attachments.Add(imagepath)
                                                If ViewState("Pathforsent") <> Nothing Then
                                                    If IsDBNull(dt.Rows(0)(0)) Then
                                                        Throw New Exception("Field HOC_WEB_IMAGEPATH in hospital table is empty")
                                                    Else
                                                        hidFolderName.Value = "ClaimForm"
                                                        Dim SrcFileDir As String = ConfigurationManager.AppSettings("PatientFileFolder")
                                                        If IsNothing(SrcFileDir) Then
                                                            SrcFileDir = "PatientDocs/"
                                                        ElseIf String.IsNullOrEmpty(SrcFileDir) Then
                                                            SrcFileDir = ""
                                                        Else
                                                            SrcFileDir = SrcFileDir + "/"
                                                        End If
                                                        Dim localpath As Object = ViewState("Pathforsent")
                                                        Dim pathUri As New Uri(localpath)
                                                        Dim newpath As String = pathUri.LocalPath
                                                        Dim fileAttachment As System.Net.Mail.Attachment
                                                        fileAttachment = New System.Net.Mail.Attachment(newpath)
                                                        mail.Attachments.Add(fileAttachment)
                                                    End If
                                                End If
                                                ' A new SmtpClient is made per recipient.
                                                ' Credentials are set only when a password is
                                                ' present, SSL follows sslenable (trimmed " 1 "
                                                ' still compares equal to 1), and the port comes
                                                ' from smtpport.
                                                Dim smtp As SmtpClient = New SmtpClient(hospDto.mailserverip)
                                                If hospDto.mailidpwd <> "" Then
                                                    Dim Credentials As NetworkCredential = New NetworkCredential(hospDto.flashmail, hospDto.mailidpwd)
                                                    smtp.Credentials = Credentials
                                                End If
                                                If (hospDto.sslenable.Trim = 1) Then
                                                    smtp.EnableSsl = True
                                                Else
                                                    smtp.EnableSsl = False
                                                End If
                                                smtp.Port = hospDto.smtpport
                                                ' A failed Send throws into the catch block.
                                                ' Requests already saved stay saved, and the
                                                ' remaining contacts and hospitals get no mail.
                                                smtp.Send(mail)
                                                ' Disposing the message releases the attachment
                                                ' streams, including the logo and document files
                                                ' opened above.
                                                mail.Dispose()
                                                smtp.Dispose()
                                            End If
                                        End If
                                    Else
                                        ' Rows of the other TYPE are skipped; the current message
                                        ' is simply disposed.
                                        mail.Dispose()
                                    End If
                                Next
                            End If
                        Else
                            ' The insurance branch mirrors the TPA branch row for row. It uses
                            ' rows with TYPE "I", and its subject ends with an extra space.
                            If divLbl_InsComp.InnerText.Trim <> "" Then
                                ds = bll.GetInsurancebyname(divLbl_InsComp.InnerText.Trim)
                                If ds.Rows.Count > 0 Then
                                    For c = 0 To ds.Rows.Count - 1
                                        Dim insaddress As String
                                        If ds.Rows(c)("TYPE").ToString = "I" Then
                                            insaddress = ds.Rows(c)("NAME").ToString & "<br/>" & ds.Rows(c)("ADD1").ToString
                                            If ds.Rows(c)("ADD2").ToString <> "" Then
                                                insaddress = insaddress & "<br/>" & ds.Rows(c)("ADD2").ToString
                                            End If
                                            If ds.Rows(c)("PHNO").ToString <> "" Then
                                                insaddress = insaddress & "<br/>" & ds.Rows(c)("PHNO").ToString
                                            End If
                                            tpaemail = ""
                                            If ds.Rows(c)("EMAILID").ToString <> "" Then
                                                tpaemail = ds.Rows(c)("EMAILID").ToString
                                            End If
                                            mailBody = Replace(mailBody, "[Address]", insaddress)
                                            If (ds.Rows(c)("EMAILREQ").ToString = "N") Then
                                                mail.Dispose()
                                            Else
                                                mail = New MailMessage
                                                mail.IsBodyHtml = True
                                                mail.Subject = " Procedure Requested Details "
                                                mail.Body = mailBody
                                                mail.From = New MailAddress(hospDto.flashmail)
                                                If tpaemail = "" Then
                                                    Dim popupScript As String = "<script type='text/javascript'>alert('Email id is not entered for the insurance');</script>"
                                                    ClientScript.RegisterStartupScript(Me.GetType(), "Email ID", popupScript, False)
                                                    mail.Dispose()
                                                Else
                                                    mail.[To].Add(tpaemail)
                                                    Dim Paths As String = Server.MapPath("~/img/HospitalLogo.png")
                                                    Dim imagepath As Attachment = New System.Net.Mail.Attachment(Paths)
                                                    imagepath.ContentId = "HospitalLogo.png"
                                                    mail.Attachments.Add(imagepath)
                                                    If ViewState("Pathforsent") <> Nothing Then
                                                        If IsDBNull(dt.Rows(0)(0)) Then
                                                            Throw New Exception("Field HOC_WEB_IMAGEPATH in hospital table is empty")
                                                        Else
                                                            hidFolderName.Value = "ClaimForm"
                                                            Dim SrcFileDir As String = ConfigurationManager.AppSettings("PatientFileFolder")
                                                            If IsNothing(SrcFileDir) Then
                                                                SrcFileDir = "PatientDocs/"
                                                            ElseIf String.IsNullOrEmpty(SrcFileDir) Then
                                                                SrcFileDir = ""
                                                            Else
                                                                SrcFileDir = SrcFileDir + "/"
                                                            End If
                                                            Dim localpath As Object = ViewState("Pathforsent")
                                                            Dim pathUri As New Uri(localpath)
                                                            Dim newpath As String = pathUri.LocalPath
                                                            Dim fileAttachment As System.Net.Mail.Attachment
                                                            fileAttachment = New System.Net.Mail.Attachment(newpath)
                                                            mail.Attachments.Add(fileAttachment)
                                                        End If
                                                    End If
                                                    Dim smtp As SmtpClient = New SmtpClient(hospDto.mailserverip)
                                                    If hospDto.mailidpwd <> "" Then
                                                        Dim Credentials As NetworkCredential = New NetworkCredential(hospDto.flashmail, hospDto.mailidpwd)
                                                        smtp.Credentials = Credentials
                                                    End If
                                                    If (hospDto.sslenable.Trim = 1) Then
                                                        smtp.EnableSsl = True
                                                    Else
                                                        smtp.EnableSsl = False
                                                    End If
                                                    smtp.Port = hospDto.smtpport
                                                    smtp.Send(mail)
                                                    mail.Dispose()
                                                    smtp.Dispose()
                                                End If
                                            End If
                                        Else
                                            mail.Dispose()
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next

                End If
                ' i is zero only when every row's SendProcedureRequest returned True. In that case
                ' the parent dialog is closed and its btnShow clicked so the calling page reloads;
                ' otherwise the dialog stays open with an error.
                If i = 0 Then
                    RunScript("ShowSuccess();", False)
                    RunScript("window.parent.$('#CallingPageDiv').dialog('close');", False)
                    RunScript(" window.parent.$('#btnShow').click();", False)
                Else
                    RunScript("ShowError('Error','Failed to save.');LoadQuery();", False)
                    Exit Sub
                End If
            ElseIf op_Status.Value = "I" Or op_Status.Value = "E" Then
                ' The query branch requires a real status change: reposting the same "I" or "E"
                ' that hdnPreReqStatus already holds gives the warning below.
                If hdnPreReqStatus.Value <> op_Status.Value Then
                    If op_Status.Value = "I" Then
                        ' An ask needs query text. It is logged against the SlNo query-string
                        ' value with the fixed values "R" and "Proc", the person from qryAskTo,
                        ' and the same patient reference rule as the send path.
                        If txtQuery.Value = "" Then
                            RunScript("ShowError('Warning','Please enter internal query to ask');LoadQuery();", False)
                            txtQuery.Focus()
                            Exit Sub
                        Else
                            If bll.SaveQueryLog(Request.QueryString("SlNo"), "R", op_Status.Value, txtQuery.Value, hdn_doctor.Value, hdn_patientno.Value, qryAskTo.Value, ViewState("items"), hdn_pattype.Value, IIf(hdn_pattype.Value = "IP", hdnIPNo.Value, hdn_vsc_slno.Value), "Proc", ViewState("items_app")) = False Then
                                RunScript("ShowError('Error','Failed to save query log.');LoadQuery();", False)
                                Exit Sub
                            End If
                        End If
                    ElseIf op_Status.Value = "E" Then
                        ' A reply goes through the same SaveQueryLog call as an ask; only the
                        ' warning text and the status value "E" differ.
                        If txtQuery.Value = "" Then
                            RunScript("ShowError('Warning','Please enter internal query to reply');LoadQuery();", False)
                            txtQuery.Focus()
                            Exit Sub
                        Else
                            If bll.SaveQueryLog(Request.QueryString("SlNo"), "R", op_Status.Value, txtQuery.Value, hdn_doctor.Value, hdn_patientno.Value, qryAskTo.Value, ViewState("items"), hdn_pattype.Value, IIf(hdn_pattype.Value = "IP", hdnIPNo.Value, hdn_vsc_slno.Value), "Proc", ViewState("items_app")) = False Then
                                RunScript("ShowError('Error','Failed to save query log.');LoadQuery();", False)
                                Exit Sub
                            End If

                        End If
                    End If
                Else
                    ' The status is unchanged, so focus returns to op_Status and nothing is saved.
                    RunScript("ShowError('Warning','Please change the status ');LoadQuery();", False)
                    op_Status.Focus()
                    Exit Sub
                End If

            End If
            ' Reached after a successful query log save, and also after a fully successful "S"
            ' branch, which has already run the same three scripts.
            RunScript("ShowSuccess();", False)
            RunScript("window.parent.$('#CallingPageDiv').dialog('close');", False)
            RunScript(" window.parent.$('#btnShow').click();", False)

        Catch ex As Exception
            ' Any exception is logged with its message and the raw URL and shown as a generic
            ' warning. Nothing saved before the exception is undone.
            Dim logFunction As GenFunction = New GenFunction
            logFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Warning','Failed to send procedure request.');", False)
        End Try
    End Sub
End Class
