' Drives the procedure-request page through a signed-in browser to test its query dialog: asking
' and replying to internal queries, how saved replies are shown, which saves are refused, when the
' TPA is mailed, and how a failed row is reported. Each test builds its own request with
' NewRequest, opens the page with a status in the query string, and posts form values with the
' btSave button. It then checks the returned HTML and reads the database back through Scalar.
Imports Xunit

Public Class QueryTests
    ''' <summary>
    ''' Post lays these values over the fields of the last page, so every other field keeps its
    ''' rendered value; the asked-to is always N here.
    ''' </summary>
    Private Shared Function Values(status As String, query As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"op_Status", status}, {"txtQuery", query}, {"qryAskTo", "N"}}
    End Function

    <Fact>
    Public Sub AsksAndRepliesToAnInternalQuery()
        Dim r = NewRequest()
        Dim b = Browser.SignedIn()
        b.Open(r)
        b.Post(Values("I", "Is the MRI needed?"), "btSave")
        Assert.Contains("ShowSuccess();", b.Html)
        ' SaveQueryLog writes the posted status into inc_close, so an internal ask leaves the
        ' request at I.
        Assert.Equal("I", CStr(Scalar("SELECT inc_close FROM proc_request WHERE ins_slno = @p0", r.SlNo)))
        b.Open(r, "I")
        Assert.Matches("align='left'.*Asha Nair&nbsp;Asked >.*>Is the MRI needed\?<", b.Html)
        b.Post(Values("E", "Yes, with contrast"), "btSave")
        Assert.Contains("ShowSuccess();", b.Html)
        ' SaveQueryLog stores type REP for status E and ASK otherwise, with the session user;
        ' string_agg orders by iqc_slno, so the ask comes before the reply.
        Assert.Equal("ASK,I,N,U1|REP,E,N,U1", CStr(Scalar("SELECT string_agg(concat_ws(',', type, iqc_status, iqc_queryaskto, usc_code), '|' ORDER BY iqc_slno) FROM query_log WHERE ins_slno = @p0 AND qdatetime > now() - interval '1 hour'", r.SlNo)))
        b.Open(r, "E")
        Assert.Matches("align='right'.*Asha Nair&nbsp;Replied .*title='Nurse'.*>Yes, with contrast<", b.Html)
    End Sub

    <Fact>
    Public Sub ShowsInternalAndExternalRepliesWithNoAskedToAsInsurance()
        Dim r = NewRequest()
        Scalar("INSERT INTO query_log (ins_slno, iqc_status, iqc_querytype, type, usc_code, query, qdatetime) VALUES" &
               " (@p0, 'E', 'I', 'REP', 'U1', 'Noted internally', '2026-12-11 08:00'), (@p0, 'E', 'E', 'REP', 'U1', 'Approved by insurer', '2026-12-12 09:00')", r.SlNo)
        Dim b = Browser.SignedIn()
        b.Open(r)
        ' With no asked-to, both replies carry the Insurance title; only the external one is
        ' followed by the External Query image.
        Assert.Matches("Replied </strong></i><div class='RUserType' title='Insurance'[^>]*>I</div><i><strong>11/12/2026 08:00:00 AM.*>Noted internally<", b.Html)
        Assert.Matches("Replied </strong></i><div class='RUserType' title='Insurance'[^>]*>I</div><img class='RUserType' title='External Query'.*>Approved by insurer<", b.Html)
    End Sub

    <Fact>
    Public Sub SaveRefusesAnEmptyQueryTheSameStatusAndASendWhileAQueryIsOpen()
        Dim r = NewRequest()
        Dim b = Browser.SignedIn()
        b.Open(r)
        ' No refused save adds a query-log row, so the count below stays at the two rows
        ' NewRequest seeded.
        b.Post(Values("I", ""), "btSave")
        Assert.Contains("ShowError('Warning','Please enter internal query to ask')", b.Html)
        b.Open(r, "I")
        ' Saving with the same status the page was opened with is refused.
        b.Post(Values("I", "Again?"), "btSave")
        Assert.Contains("ShowError('Warning','Please change the status ')", b.Html)
        b.Open(r, "I")
        ' A send while an internal ask is open is refused, so no procedure line becomes S.
        b.Post(Values("S", ""), "btSave")
        Assert.Contains("ShowError('Warning','Please enter internal query reply for corresponding internal query ask')", b.Html)
        Assert.Equal(2L, CLng(Scalar("SELECT count(*) FROM query_log WHERE ins_slno = @p0", r.SlNo)))
        Assert.Equal(0L, CLng(Scalar("SELECT count(*) FROM proc_request_line WHERE ins_slno = @p0 AND inc_status = 'S'", r.SlNo)))
    End Sub

    <Fact>
    Public Sub MailIsSentOnlyToAContactThatWantsItAndHasAnAddress()
        ' An emailReq of N is set on both payer contacts, so a successful send must leave no mail
        ' for the TPA address.
        Dim unwanted = NewRequest(emailReq:="N")
        Dim b = Browser.SignedIn()
        b.Open(unwanted)
        b.Post(Values("S", ""), "btSave")
        Assert.Contains("ShowSuccess();", b.Html)
        Assert.Empty(Mails.All("tpa-" & unwanted.Key & "@care.test"))

        Dim noAddress = NewRequest()
        ' With the TPA address cleared the page alerts, yet both procedure lines are still sent,
        ' and no mail file may name this TPA.
        Scalar("UPDATE payer SET emailid = NULL WHERE code = @p0", "TP" & noAddress.Key)
        b.Open(noAddress)
        b.Post(Values("S", ""), "btSave")
        Assert.Contains("alert('Email id is not entered for the insurance')", b.Html)
        Assert.Equal(2L, CLng(Scalar("SELECT count(*) FROM proc_request_line WHERE ins_slno = @p0 AND inc_status = 'S'", noAddress.SlNo)))
        Assert.Empty(IO.Directory.GetFiles(Mails.Folder).Where(Function(f) IO.File.ReadAllText(f).Contains("Care TPA " & noAddress.Key)))
    End Sub

    <Fact>
    Public Sub AFailedRowIsLoggedAndTheDialogStaysOpen()
        Dim r = NewRequest()
        Dim b = Browser.SignedIn()
        b.Open(r)
        ' The line is deleted after the page rendered it, so the page still posts it, but
        ' SendProcedureRequest's update matches no row and returns False.
        Dim gone = CInt(Scalar("DELETE FROM proc_request_line WHERE ins_slno = @p0 AND sino = 2 RETURNING inc_slno", r.SlNo))
        b.Post(Values("S", ""), "btSave")
        Assert.Contains("ShowError('Error','Failed to save.')", b.Html)
        Assert.DoesNotContain("dialog('close')", b.Html)
        Assert.Equal(1L, CLng(Scalar("SELECT count(*) FROM proc_request_line WHERE ins_slno = @p0 AND inc_status = 'S'", r.SlNo)))
        ' The log sits in the Log folder of the site's source tree under the root that holds
        ' start.sh; the deleted row's inc_slno follows "SLNO : ".
        Assert.Contains("SLNO : " & gone & " ", IO.File.ReadAllText(IO.Path.Combine(Mails.Root(), "src", "Log", "ErrorLog.txt")))
    End Sub
End Class
