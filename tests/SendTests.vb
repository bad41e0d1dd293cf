' Checks that one save with status S sends every procedure line of a new request and mails the TPA
' a filled-in template. Mails reads what the site wrote to a Maildir folder and waits a second
' first, so that a mail still being written is not missed.
Imports System.IO
Imports Xunit

Public Class SendTests
    Private Shared ReadOnly Save As New Dictionary(Of String, String) From {{"op_Status", "S"}}

    <Fact>
    Public Sub SendsEachProcedureAndMailsTheTpa()
        Dim r = NewRequest()
        Dim b = Browser.SignedIn()
        b.Open(r)
        ' The remarks hold an apostrophe: the page doubles quotes and SendProcedureRequest undoes
        ' that, so the stored text must equal the typed text exactly.
        b.Post(New Dictionary(Of String, String) From {{"op_Status", "S"}, {"txtRemarks", "Knee pain, O'Neil referred"}}, "btSave")
        Assert.Contains("ShowSuccess();", b.Html)
        Assert.Equal(2L, CLng(Scalar("SELECT count(*) FROM proc_request_line WHERE ins_slno = @p0 AND inc_status = 'S' AND inc_usc_code = 'U1' AND inc_remarks = @p1 AND inc_sentdate IS NOT NULL", r.SlNo, "Knee pain, O'Neil referred")))
        Assert.Equal("S", CStr(Scalar("SELECT inc_close FROM proc_request WHERE ins_slno = @p0", r.SlNo)))
        Dim mail = Mails.Find("tpa-" & r.Key & "@care.test")
        Assert.Contains("Subject: Procedure Requested Details", mail)
        Assert.Contains("From: procedures@hospital.test", mail)
        Assert.Contains("content-ID: <HospitalLogo.png>", mail)
        Dim body = mail
        Assert.Contains("<strong>City Hospital</strong><br />PO Box 100, Main Road Block A, Dubai", body)
        Assert.Contains("To,<br />Care TPA " & r.Key & "<br/>PO Box 2<br/>Bur Dubai<br/>04-222", body)
        Assert.Contains(">POL-555</td>", body)
        Assert.Contains(">" & r.PtNo & "</td>", body)
        Assert.Contains(">Gulf Insurance " & r.Key & "</td>", body)
        Assert.Contains("Date: " & DateTime.Today.ToString("dd/MMM/yyyy"), body)
        ' Any bracketed placeholder still in the body means part of the template was not filled
        ' in.
        Assert.DoesNotMatch("\[(Head|INSURANCE|INSURANCEADDRESS|Date|Content1|PrintDate|Address)\]", body)
    End Sub
End Class

''' <summary>The mail that the site sent, as the mail stand-in keeps it (Maildir .run/mail).</summary>
Public Module Mails
    ''' <summary>
    ''' Computed once, when the module is first used, from the root that holds start.sh.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Root(), ".run", "mail", "new")

    Public Function Root() As String
        Dim dir = AppContext.BaseDirectory
        ' Walks up from the test binaries one directory at a time until it reaches the directory
        ' holding start.sh.
        While Not File.Exists(Path.Combine(dir, "start.sh")) : dir = Path.GetDirectoryName(dir.TrimEnd("/"c)) : End While
        Return dir
    End Function

    ''' <summary>The mails to that address (a second later, so that none is still on its way).</summary>
    Public Function All(recipient As String) As String()
        Threading.Thread.Sleep(1000)
        Return Directory.GetFiles(Folder).Select(Function(f) File.ReadAllText(f)).Where(Function(m) m.Contains("To: " & recipient)).ToArray()
    End Function

    Public Function Find(recipient As String) As String
        ' Assert.Single fails the test unless exactly one mail matched the recipient.
        Return Assert.Single(All(recipient))
    End Function
End Module
