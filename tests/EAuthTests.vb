Imports Xunit

Public Class EAuthTests
    ''' <summary>
    ''' Form fields for a send, status S with non-blank remarks, shared by the tests that post
    ''' btSave.
    ''' </summary>
    Private Shared ReadOnly Send As New Dictionary(Of String, String) From {{"op_Status", "S"}, {"txtRemarks", "Needs approval"}}

    ''' <summary>A request of insurer and TPA with e-authorization, at a hospital with it.</summary>
    Private Shared Function EAuthRequest() As (SlNo As Integer, PtNo As String, Key As String)
        Scalar("UPDATE hospital SET eauth_flag = 'Y'")
        Return NewRequest(payerEAuth:="Y")
    End Function

    ''' <summary>
    ''' The visit key is 'V' joined to the request key with SQL's || operator; Convert.ToString
    ''' turns a NULL into an empty string, which the tests compare to "".
    ''' </summary>
    Private Shared Function AuthId(r As (SlNo As Integer, PtNo As String, Key As String)) As String
        Return Convert.ToString(Scalar("SELECT eauth_id FROM visit WHERE vsc_slno = 'V' || @p0", r.Key))
    End Function

    Private Shared Function Log(r As (SlNo As Integer, PtNo As String, Key As String)) As String
        ' string_agg joins every log message of the visit in cld_slno order with '|'; with no rows
        ' it yields NULL, read here as "".
        Return Convert.ToString(Scalar("SELECT string_agg(clc_msg, '|' ORDER BY cld_slno) FROM ceed_log WHERE vsc_slno = 'V' || @p0", r.Key))
    End Function

    <Fact>
    Public Sub SendsWithAnAcceptedEAuthorization()
        Dim r = EAuthRequest()
        Dim b = Browser.SignedIn()
        b.Open(r)
        b.Post(Send, "btSave")
        Assert.Contains("ShowSuccess();", b.Html)
        Dim id = AuthId(r)
        ' The id the service hands back must then appear in the log message and on both request
        ' lines, which are counted with status S below.
        Assert.StartsWith("EA-", id)
        Assert.Equal("Authorization " & id & " accepted", Log(r))
        Assert.Equal(2L, CLng(Scalar("SELECT count(*) FROM proc_request_line WHERE ins_slno = @p0 AND inc_status = 'S' AND inc_eauthid = @p1", r.SlNo, id)))
        ' The service side keeps each accepted authorization as <id>.xml under
        ' App_Data/Authorizations of the eauth folder.
        Assert.True(IO.File.Exists(IO.Path.Combine(Mails.Root(), "stubs", "eauth", "App_Data", "Authorizations", id & ".xml")))
    End Sub

    <Fact>
    Public Sub ARejectedEAuthorizationSendsNothingAndKeepsTheErrors()
        Dim r = EAuthRequest()
        ' Deleting the visit's diagnoses makes the service reject the file with exactly one error,
        ' which the pattern below expects word for word.
        Scalar("DELETE FROM diagnosis WHERE vsc_slno = 'V' || @p0", r.Key)
        Dim b = Browser.SignedIn()
        b.Open(r)
        b.Post(Send, "btSave")
        Assert.Contains("ShowError('Warning','Eauthorization failed. please check the settings.')", b.Html)
        ' The log keeps the HTML-formatted error list; ^ and $ make the whole message match, so
        ' any other error or extra text fails.
        Assert.Matches("^File rejected: 1 error\(s\)<br/><div class=""ErrorInnerMsg EnableSelection""><b>1</b>. Authorization > Diagnoses > At least one diagnosis is required<br/></div>$", Log(r))
        Assert.Equal("", AuthId(r))
        Assert.Equal(0L, CLng(Scalar("SELECT count(*) FROM proc_request_line WHERE ins_slno = @p0 AND inc_status = 'S'", r.SlNo)))
        ' At least one eAuthError*.xml file under src/XML must name the failing path as
        ' Authorization,Diagnoses.
        Assert.Contains(IO.Directory.GetFiles(IO.Path.Combine(Mails.Root(), "src", "XML"), "eAuthError*.xml"), Function(f) IO.File.ReadAllText(f).Contains("Authorization,Diagnoses"))
    End Sub

    <Fact>
    Public Sub RefusesEmptyRemarksAndAWrongLogin()
        Dim r = EAuthRequest()
        Dim b = Browser.SignedIn()
        b.Open(r)
        ' A single space counts as empty remarks; the page refuses before sending, so the log
        ' stays empty.
        b.Post(New Dictionary(Of String, String) From {{"op_Status", "S"}, {"txtRemarks", " "}}, "btSave")
        Assert.Contains("ShowError('Warning','Please enter remarks.')", b.Html)
        Assert.Equal("", Log(r))
        ' The wrong password is put back in Finally so later tests still log in even if the post
        ' throws.
        Scalar("UPDATE eclaim_settings SET paramvalue = 'wrong' WHERE paramid = 'DHALOGINPASSWORD'")
        Try
            b.Open(r)
            b.Post(Send, "btSave")
        Finally
            Scalar("UPDATE eclaim_settings SET paramvalue = 'secret' WHERE paramid = 'DHALOGINPASSWORD'")
        End Try
        Assert.Contains("Eauthorization failed", b.Html)
        Assert.StartsWith("Login failed", Log(r))
        Assert.Equal(0L, CLng(Scalar("SELECT count(*) FROM proc_request_line WHERE ins_slno = @p0 AND inc_status = 'S'", r.SlNo)))
    End Sub

    <Fact>
    Public Sub CancelsTheVisitsEAuthorization()
        Dim r = EAuthRequest()
        Dim b = Browser.SignedIn()
        b.Open(r)
        b.Post(Send, "btSave")
        Dim id = AuthId(r)
        ' Opening with status S shows the sent request, where btnCancel is posted with no other
        ' fields.
        b.Open(r, "S")
        b.Post(New Dictionary(Of String, String), "btnCancel")
        Assert.Contains("ShowSuccess();", b.Html)
        Assert.Equal("", AuthId(r))
        Dim root = IO.Path.Combine(Mails.Root(), "stubs", "eauth", "App_Data")
        ' A cancel moves the authorization's xml from Authorizations to Cancelled on the service
        ' side.
        Assert.True(IO.File.Exists(IO.Path.Combine(root, "Cancelled", id & ".xml")))
        Assert.False(IO.File.Exists(IO.Path.Combine(root, "Authorizations", id & ".xml")))
    End Sub

    <Fact>
    Public Sub ACancelThatIsNotDeliveredOrIsRefusedKeepsTheAuthorization()
        Dim r = EAuthRequest()
        Dim b = Browser.SignedIn()
        b.Open(r)
        b.Post(Send, "btSave")
        Dim id = AuthId(r)
        ' The link points at port 1 so the cancel is not delivered; the real link is restored in
        ' Finally.
        Scalar("UPDATE eclaim_settings SET paramvalue = 'http://127.0.0.1:1/eauth' WHERE paramid = 'EAUTHLINK'")
        Try
            b.Open(r, "S")
            b.Post(New Dictionary(Of String, String), "btnCancel")
        Finally
            Scalar("UPDATE eclaim_settings SET paramvalue = 'http://127.0.0.1:8080/eauth/ValidateTransactions.asmx' WHERE paramid = 'EAUTHLINK'")
        End Try
        Assert.Contains("ShowError('Error','Failed to cancel.')", b.Html)
        Assert.Equal(id, AuthId(r))
        ' An id the service does not know is refused, and since the cancel failed the visit keeps
        ' it.
        Scalar("UPDATE visit SET eauth_id = 'EA-unknown' WHERE vsc_slno = 'V' || @p0", r.Key)
        b.Open(r, "S")
        b.Post(New Dictionary(Of String, String), "btnCancel")
        Assert.Contains("ShowError('Error','Failed to cancel.')", b.Html)
        Assert.Equal("EA-unknown", AuthId(r))
    End Sub

    <Fact>
    Public Sub ShowsTheEAuthorizationResponses()
        Dim r = EAuthRequest()
        Dim b = Browser.SignedIn()
        ' The arguments are nested under paramData; doubled braces in the interpolated string
        ' produce literal braces.
        Dim ask = $"{{""paramData"":{{""visitNo"":""V{r.Key}"",""ptno"":""{r.PtNo}"",""doCode"":""D{r.Key}""}}}}"
        Assert.Equal("""No response found.""", b.Method("LoadResponse", ask))
        b.Open(r)
        b.Post(Send, "btSave")
        ' The method returns a JSON-encoded string of HTML, so it is deserialized to a plain
        ' String before matching.
        Dim table = System.Text.Json.JsonSerializer.Deserialize(Of String)(b.Method("LoadResponse", ask))
        ' One row is expected, ending the table: serial 1, a two-digit, two-digit, four-digit date
        ' with a 12-hour time, and the accepted message.
        Assert.Matches("<tr><td style='text-align:center'>1</td><td>\d\d/\d\d/\d{4} \d\d:\d\d:\d\d [AP]M</td><td[^>]*>Authorization EA-[^<]+ accepted</td></tr></tbody></table>$", table)
    End Sub
End Class
