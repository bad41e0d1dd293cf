Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web.UI
Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class NS_DischargeRequest
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents grdProcDetls As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents hdn_doctor As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdn_patientno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdn_vslno As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    ''' <summary>
    ''' Creates folder_name under ftpPath with an FTP MakeDirectory request and returns True on
    ''' success. If the server answers "file unavailable" and the description says the path cannot
    ''' be found, it creates patientfolder first and then retries folder_name; for example, with
    ''' folder_name "P1/ClaimForm" and patientfolder "P1", a failed MKD of "P1/ClaimForm" leads to
    ''' MKD "P1" and then a second MKD "P1/ClaimForm". A "file unavailable" reply with any other
    ''' description returns True, so an existing folder counts as success.
    ''' </summary>
    Private Shared Function FolderCreate1(folder_name As String, ByVal userName As String, ByVal pass As String, ftpPath As String, patientfolder As String) As Boolean
        Try
            Dim ftpr As Net.FtpWebRequest
            Dim ftpresponse As Net.FtpWebResponse
            ftpr = Net.WebRequest.Create(ftpPath + "/" + folder_name)
            ftpr.Credentials = New System.Net.NetworkCredential(userName, pass)
            ftpr.Method = Net.WebRequestMethods.Ftp.MakeDirectory
            ' KeepAlive is off so each request closes its control connection; the recursive
            ' retries open fresh connections.
            ftpr.KeepAlive = False
            ftpresponse = ftpr.GetResponse
            ftpresponse.Close()

        Catch ex As Net.WebException
            ' The server reply travels on the exception; a network failure with no reply leaves it
            ' Nothing and goes straight to logging.
            Dim ftpresponse As Net.FtpWebResponse = ex.Response
            If ftpresponse IsNot Nothing Then ftpresponse.Close()
            If ftpresponse IsNot Nothing AndAlso ftpresponse.StatusCode = Net.FtpStatusCode.ActionNotTakenFileUnavailable Then
                If (InStr(ftpresponse.StatusDescription, "The system cannot find the path specified") > 0) Then
                    ' If folder_name equals patientfolder, the top-level folder itself cannot be
                    ' created and the method returns False without recursing, which stops endless
                    ' recursion.
                    If (folder_name <> patientfolder AndAlso FolderCreate1(patientfolder, userName, pass, ftpPath, patientfolder)) Then
                        If (FolderCreate1(folder_name, userName, pass, ftpPath, patientfolder)) Then
                            Return True
                        End If
                    Else
                        Return False
                    End If

                Else
                    Return True
                End If

            End If
            ' Reached for non-550 failures, or when the retry of folder_name fails; these are
            ' logged and reported as False.
            If ftpresponse IsNot Nothing Then ftpresponse.Close()
            Dim clsComFuns As New GenFunction
            clsComFuns.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + "", ex, "", "")
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Uploads the local file at filename, not the SourceFile bytes, to the FTP URL FtpFileName in
    ''' binary passive mode, then deletes the local file. Only a WebException is logged and rethrown
    ''' to the caller; there is no False return path.
    ''' </summary>
    Private Shared Function uploadfile(ByVal SourceFile As Byte(), ByVal FtpFileName As String, ByVal ftpUserName As String, ByVal ftpPassword As String, Optional ByVal ftppath As String = "", Optional ByVal filefolder As String = "", Optional ByVal filename As String = "") As Boolean

        Try
            Dim ftpr As Net.FtpWebRequest
            Dim bytes As Byte()
            ftpr = Net.WebRequest.Create(FtpFileName)
            ftpr.Method = Net.WebRequestMethods.Ftp.UploadFile
            ftpr.Credentials = New System.Net.NetworkCredential(ftpUserName, ftpPassword)
            ftpr.UsePassive = True
            ftpr.UseBinary = True
            ftpr.KeepAlive = False
            Using fileStream As New IO.FileStream(filename, IO.FileMode.Open)
                ' The buffer is sized to the whole file, so a file over Integer.MaxValue bytes
                ' overflows CInt and throws before any upload starts.
                ReDim bytes(CInt(fileStream.Length) - 1)
                fileStream.Read(bytes, 0, CInt(fileStream.Length))
                fileStream.Flush()
                fileStream.Close()
                fileStream.Dispose()
            End Using

            ' ContentLength is set before the request stream is opened; the upload stream cannot
            ' be obtained first.
            ftpr.ContentLength = bytes.Length
            Using ftpStream As IO.Stream = ftpr.GetRequestStream

                ftpStream.Write(bytes, 0, bytes.Length)
                ftpStream.Close()
            End Using

            Dim ftpResponse As Net.FtpWebResponse = ftpr.GetResponse()
            ftpResponse.Close()
            ' The local copy is removed only after the server confirms the upload, so a failed
            ' transfer leaves the file on disk.
            Dim objfile As New IO.FileInfo(filename)
            If (objfile.Exists) Then
                IO.File.Delete(filename)
            End If
            Return True

        Catch ex As Net.WebException
            Dim clsComFuns As New GenFunction
            clsComFuns.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + "", ex, "", "")
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Cancels using the hidden-field values LoadPageContent filled on first load. On success, the
    ''' scripts run in order: show the message, close the parent page's dialog, then click the
    ''' parent's btnShow button. On failure, it shows an error and calls LoadQuery.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        If CanceleAuthorization(hdn_vslno.Value, hdn_patientno.Value, hdn_doctor.Value) = True Then
            RunScript("ShowSuccess();", False)
            RunScript("window.parent.$('#CallingPageDiv').dialog('close');", False)
            RunScript(" window.parent.$('#btnShow').click();", False)
        Else
            RunScript("ShowError('Error','Failed to cancel.');LoadQuery();", False)

        End If
    End Sub

    ''' <summary>
    ''' Page method called from script; it expects the keys visitNo, ptno and doCode. A missing key
    ''' throws KeyNotFoundException inside the Try, so the caller gets "" rather than an error.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function LoadResponse(paramData As Dictionary(Of String, String)) As String
        Dim appBLL As New CeedBLL
        Dim response As String
        Dim strHtml As String
        Dim dtResponse As DataTable = New DataTable()
        Dim VisitID, ptno, docCode As String
        Try
            VisitID = String.Empty
            ptno = String.Empty
            docCode = String.Empty
            Dim i As Integer = 1
            VisitID = paramData("visitNo").Trim
            ptno = paramData("ptno").Trim
            docCode = paramData("doCode").Trim

            dtResponse = appBLL.LoadResponse(ptno, docCode, VisitID)
            If dtResponse.Rows.Count > 0 Then
                ' Rows are numbered from 1 by i. Dates use the invariant culture, so the 12-hour
                ' format and AM/PM markers do not depend on server culture.
                strHtml = "<table style='width:100%;font-size: 13px !important;' class='TableData FS11 TableDataHover CommonTable dataTable'><thead><th>Sl#</th><th>Date</th><th>Message</th></thead><tbody style='font-size: 12px !important;'>"
                For Each dr As DataRow In dtResponse.Rows
                    strHtml &= "<tr>"
                    strHtml = strHtml & "<td style='text-align:center'>" & i & "</td>"
                    strHtml = strHtml & "<td>" & CType(dr("CLD_EDTDATE"), DateTime).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "</td>"
                    ' The message is HTML-encoded because it is pasted into markup; pre-wrap keeps
                    ' its line breaks inside a 300px column.
                    strHtml = strHtml & "<td style='white-space: pre-wrap;max-width: 300px;'>" & HttpUtility.HtmlEncode(dr("CLC_MSG").ToString) & "</td>"
                    strHtml &= "</tr>"
                    i = i + 1
                Next
                strHtml &= "</tbody></table>"
                response = strHtml

            Else
                strHtml = "No response found."
                response = strHtml

            End If
            Return response

        Catch ex As Exception
            Dim clsComFuns As New GenFunction
            clsComFuns.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + "", ex, "", "")
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Moves the header and top pager into thead and the bottom pager into tfoot so the grid
    ''' renders a proper table structure. It must run after DataBind, because before binding these
    ''' rows are Nothing and the checks skip them.
    ''' </summary>
    Private Sub SetPager()
        grdProcDetls.UseAccessibleHeader = True
        If Not IsNothing(grdProcDetls.HeaderRow) Then
            grdProcDetls.HeaderRow.TableSection = TableRowSection.TableHeader
        End If
        If Not IsNothing(grdProcDetls.TopPagerRow) Then
            grdProcDetls.TopPagerRow.TableSection = TableRowSection.TableHeader
        End If
        If Not IsNothing(grdProcDetls.BottomPagerRow) Then
            grdProcDetls.BottomPagerRow.TableSection = TableRowSection.TableFooter
        End If
    End Sub

End Class
