Imports System.IO
Imports Xunit

Public Class FileTests
    ''' <summary>
    ''' Small ASCII bytes starting with a PDF header; every upload sends these so stored files can
    ''' be compared byte for byte.
    ''' </summary>
    Private Shared ReadOnly Pdf As Byte() = Text.Encoding.ASCII.GetBytes("%PDF-1.4 test file")
    ''' <summary>
    ''' Empty field set for posts that only press a button.
    ''' </summary>
    Private Shared ReadOnly None As New Dictionary(Of String, String)

    Private Shared Function OnFtp(relative As String) As String
        ' Maps a path under PatientDocs to the local folder the tests read stored uploads from.
        Return Path.Combine(Mails.Root(), ".run", "ftp", "PatientDocs", relative)
    End Function

    Private Shared Function Upload(b As Browser, field As String, button As String, name As String) As String
        ' Posts Pdf under the given file input together with the button that triggers the upload.
        Return b.Post(None, button, files:=New Dictionary(Of String, (Name As String, Content As Byte())) From {{field, (name, Pdf)}})
    End Function

    ''' <summary>Attaches scan.pdf to a procedure row as the page's script does; gives back the answer as JSON text.</summary>
    Private Shared Function Attach(b As Browser, ptno As String) As String
        ' The file goes as Base64 in the data property of the JSON body, with ptno and filename
        ' alongside.
        Return b.Method("UploadAttachFile", Text.Json.JsonSerializer.Serialize(New With {.data = Convert.ToBase64String(Pdf), .ptno = ptno, .filename = "scan.pdf"}))
    End Function

    ''' <summary>Removes an approval (A) or claim (C) file of an OP request as the delete icon does.</summary>
    Private Shared Function Remove(b As Browser, r As (SlNo As Integer, PtNo As String, Key As String), divId As String, slno As String) As String
        ' qseq goes empty and flag as "0"; divId picks the approval (A) or claim (C) list and slno
        ' the file row.
        Return b.Method("btnRemovAFileSatus", $"{{""paramData"":{{""ptno"":""{r.PtNo}"",""pattype"":""OP"",""vscslno"":""V{r.Key}"",""qseq"":"""",""divId"":""{divId}"",""slno"":""{slno}"",""flag"":""0""}}}}")
    End Function

    <Fact>
    Public Sub UploadsClaimFormsOfTheSameNameAsTwoFiles()
        Dim r = NewRequest()
        Dim b = Browser.SignedIn()
        b.Open(r)
        Upload(b, "txt_fileupload", "btn_upload", "claim form.pdf")
        Assert.Contains("ShowError('Warning','File uploaded.')", b.Html)
        Dim stored = CStr(Scalar("SELECT filepath FROM query_log WHERE ins_slno = @p0 ORDER BY iqc_slno DESC LIMIT 1", r.SlNo))
        ' The stored name is digits followed by the name with its space removed, as in
        ' <digits>claimform.pdf.
        Assert.Matches("^\d+claimform\.pdf$", stored)
        Assert.Equal(Pdf, File.ReadAllBytes(OnFtp(r.PtNo & "/ClaimForm/" & stored)))
        ' The link has a double slash between folder and file name, and the assert keeps it
        ' exactly.
        Assert.Contains($"href=""http://127.0.0.1:8080/files/PatientDocs/{r.PtNo}/ClaimForm//{stored}""", b.Html)
        Assert.Equal(1L, CLng(Scalar("SELECT count(*) FROM request_file WHERE ins_slno = @p0 AND file_type = 'C' AND file_name = @p1", r.SlNo, stored)))
        ' The pause of just over a second lets the second upload of the same name get a different
        ' digit prefix, so two files are kept instead of one.
        Threading.Thread.Sleep(1100)
        Upload(b, "txt_fileupload", "btn_upload", "claim form.pdf")
        Assert.Equal(2, Directory.GetFiles(OnFtp(r.PtNo & "/ClaimForm")).Length)
    End Sub

    <Fact>
    Public Sub UploadsAnApprovalFile()
        Dim r = NewRequest()
        Dim b = Browser.SignedIn()
        b.Open(r)
        Upload(b, "txt_apprfileupload", "btn_apprupload", "approval2.pdf")
        Assert.Contains("ShowError('Warning','File uploaded.')", b.Html)
        ' Assert.Single fails unless the folder holds exactly one file, and returns that one.
        Dim stored = Path.GetFileName(Assert.Single(Directory.GetFiles(OnFtp(r.PtNo & "/ProcedureRequest"))))
        Assert.Matches("^\d+approval2\.pdf$", stored)
        Assert.Equal(Pdf, File.ReadAllBytes(OnFtp(r.PtNo & "/ProcedureRequest/" & stored)))
        ' The stored name also appears as the value of an input in the approval grid.
        Assert.Contains($"value=""{stored}""", b.Html)
        Assert.Contains($"href=""http://127.0.0.1:8080/files/PatientDocs/{r.PtNo}/ProcedureRequest//{stored}""", b.Html)
    End Sub

    <Fact>
    Public Sub RefusesAFileTypeNotAllowedAndAnUploadWithNoFile()
        Dim r = NewRequest()
        Dim b = Browser.SignedIn()
        b.Open(r)
        Upload(b, "txt_fileupload", "btn_upload", "claim.exe")
        Assert.Contains("ShowError('Warning','Uploaded file type is not allowed')", b.Html)
        ' A refused type must not even create the patient's folder.
        Assert.False(Directory.Exists(OnFtp(r.PtNo)))
        b.Post(None, "btn_apprupload")
        Assert.Contains("ShowError('Warning','Chose a file to upload')", b.Html)
    End Sub

    <Fact>
    Public Sub AMissingOrUnreachableFtpFolderUploadsNothing()
        Dim r = NewRequest()
        Dim b = Browser.SignedIn()
        b.Open(r)
        Dim logFile = Path.Combine(Mails.Root(), "src", "Log", "ErrorLog.txt")
        ' Only the part of ErrorLog.txt written during this test is searched, starting at its
        ' earlier length.
        Dim before = If(File.Exists(logFile), File.ReadAllText(logFile).Length, 0)
        Dim answer As String
        Try
            ' The upload is pointed at an FTP base folder named nobase and the attach at port 1;
            ' the real path is restored in Finally.
            Scalar("UPDATE hospital SET ftp_imagepath = 'ftp://127.0.0.1:2121/nobase'")
            Upload(b, "txt_fileupload", "btn_upload", "claim.pdf")
            Scalar("UPDATE hospital SET ftp_imagepath = 'ftp://127.0.0.1:1'")
            answer = Attach(b, r.PtNo)
        Finally
            Scalar("UPDATE hospital SET ftp_imagepath = 'ftp://127.0.0.1:2121'")
        End Try
        ' The page still renders as a full form with view state, not an error page.
        Assert.Contains("__VIEWSTATE", b.Html)
        Assert.DoesNotContain("File uploaded.", b.Html)
        Assert.Contains("""Flag"":""Failure""", answer)
        ' The failure is logged under the method name FolderCreate1.
        Assert.Contains("Method : FolderCreate1 , Exception: ", File.ReadAllText(logFile).Substring(before))
    End Sub

    <Fact>
    Public Sub AttachesAFileToAProcedureRow()
        Dim r = NewRequest()
        ' Attach needs only a signed-in session, not an open page.
        Dim b = Browser.SignedIn()
        Dim answer = Text.Json.JsonDocument.Parse(Attach(b, r.PtNo)).RootElement
        Dim url = $"http://127.0.0.1:8080/files/PatientDocs/{r.PtNo}/ProcedureRequestFiles/{r.PtNo}scan.pdf"
        ' The stored name is the ptno followed by the original name, and the path is that name
        ' under the patient's ProcedureRequestFiles folder.
        Assert.Equal(("Success", r.PtNo & "scan.pdf", url), (answer.GetProperty("Flag").GetString(), answer.GetProperty("Filename").GetString(), answer.GetProperty("Filepath").GetString()))
        Assert.Equal(Pdf, b.Client.GetByteArrayAsync(url).Result)
        ' A ptno with a slash, <PtNo>/1, keeps the patient folder but drops the slash in the name,
        ' giving <PtNo>1scan.pdf.
        answer = Text.Json.JsonDocument.Parse(Attach(b, r.PtNo & "/1")).RootElement
        url = $"http://127.0.0.1:8080/files/PatientDocs/{r.PtNo}/ProcedureRequestFiles/{r.PtNo}1scan.pdf"
        Assert.Equal(("Success", url), (answer.GetProperty("Flag").GetString(), answer.GetProperty("Filepath").GetString()))
        Assert.Equal(Pdf, b.Client.GetByteArrayAsync(url).Result)
        ' A ptno beginning with ../ is refused with a bare Failure flag and no name or path.
        Dim refused = Attach(b, "../" & r.PtNo)
        Assert.Equal("{""Flag"":""Failure""}", refused)
    End Sub

    <Fact>
    Public Sub RemovesApprovalAndClaimFilesAndRebuildsTheGrids()
        Dim r = NewRequest()
        Dim b = Browser.SignedIn()
        b.Open(r)
        ' The new request starts with one approval (A) file; its idn_slno is the slno the remove
        ' call needs.
        Dim seq = CInt(Scalar("SELECT idn_slno FROM request_file WHERE ins_slno = @p0 AND file_type = 'A'", r.SlNo))
        Dim answer = Remove(b, r, "A", seq)
        Assert.Equal("""A""", answer)
        ' Removal only sets the removed flag; the row stays in request_file.
        Assert.True(CBool(Scalar("SELECT removed FROM request_file WHERE idn_slno = @p0", seq)))
        answer = Remove(b, r, "A", "")
        ' An empty slno answers with the JSON string False instead of a list letter.
        Assert.Equal("""False""", answer)
        ' Posting btngrdreload with the grid's hidden row field rebuilds the approval grid, which
        ' must no longer list approval1.pdf.
        b.Post(New Dictionary(Of String, String) From {{"grdfilelist$ctl02$hidIqcSlno", ""}}, target:="btngrdreload")
        Assert.DoesNotContain("approval1.pdf", b.Html)
        Assert.Contains("claim1.pdf", b.Html)
        Dim claim = CInt(Scalar("SELECT idn_slno FROM request_file WHERE ins_slno = @p0 AND file_type = 'C'", r.SlNo))
        answer = Remove(b, r, "C", claim)
        Assert.Equal("""C""", answer)
        b.Post(New Dictionary(Of String, String) From {{"gridclaimfile_list$ctl02$hidIqcSlno_cl", ""}}, target:="btngrdreload_cl")
        Assert.DoesNotContain("value=""claim1.pdf""", b.Html)
        ' Reopening shows both removals hold on a fresh load, not only in the rebuilt grids.
        b.Open(r)
        Assert.DoesNotContain("approval1.pdf", b.Html)
        Assert.DoesNotContain("claim1.pdf", b.Html)
    End Sub

    <Fact>
    Public Sub ReloadsThePageContentAndTheApprovalFilesOfAStatus()
        Dim r = NewRequest()
        Dim b = Browser.SignedIn()
        b.Open(r)
        Scalar("INSERT INTO request_file (ins_slno, file_type, file_name, idc_status) VALUES (@p0, 'C', 'claim2.pdf', 'N'), (@p0, 'A', 'asked.pdf', 'I')", r.SlNo)
        b.Post(None, target:="btnreload")
        ' The claim link, with its postback onclick quotes encoded as &#39;, must point to the new
        ' claim2.pdf under ClaimForm.
        Assert.Contains("_a_claim"" onclick=""__doPostBack(&#39;_a_claim&#39;, &#39;&#39;);"" href=""http://127.0.0.1:8080/files/PatientDocs/" & r.PtNo & "/ClaimForm/claim2.pdf""", b.Html)
        Assert.DoesNotContain("asked.pdf", b.Html)
        b.Post(New Dictionary(Of String, String) From {{"hdn_opstatus", "I"}}, target:="btnreload_opstatus")
        Assert.Contains("value=""asked.pdf""", b.Html)
        Assert.DoesNotContain("value=""approval1.pdf""", b.Html)
    End Sub
End Class
