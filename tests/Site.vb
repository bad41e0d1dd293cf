' Gives the tests direct access to the site's PostgreSQL database and a cookie-keeping HTTP client
' that acts as a browser on the procedure-request page. NewRequest seeds a complete request under
' fresh codes, so tests do not collide on keys. A Browser signs in, opens the page, and posts its
' form back with the hidden fields the page rendered. Fields and Post depend on the Html and Url
' left by the previous call, so a Post must follow an Open or another Post. Tests run one at a
' time, and they share one database, one mail folder and one log file.
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The database of the running site (start.sh makes it).</summary>
Public Module Db
    Public Const Connection As String = "Host=127.0.0.1;Port=5432;Database=procreq;Username=procreq;Password=procreq"

    ''' <summary>
    ''' Values bind by position as p0, p1 and so on, and Nothing is sent as DBNull. Each call opens
    ''' its own connection, so no transaction spans two calls.
    ''' </summary>
    Public Function Scalar(sql As String, ParamArray values() As Object) As Object
        Using conn As New NpgsqlConnection(Connection)
            conn.Open()
            Using cmd As New NpgsqlCommand(sql, conn)
                For i = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' An OP request of a new patient (codes end in the returned key) with a doctor, an insurer,
    ''' a TPA, a policy, two procedures, a claim file, an approval file and two query-log rows.
    ''' </summary>
    Public Function NewRequest(Optional payerEAuth As String = "N", Optional emailReq As String = "Y") As (SlNo As Integer, PtNo As String, Key As String)
        ' The key is eight hex characters of a new GUID, and every code is built from it: key k
        ' gives doctor Dk, patient Pk, insurer INk, TPA TPk and visit Vk.
        Dim k As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        ' The user row is shared by all requests, so inserting it again is ignored.
        Scalar("INSERT INTO users VALUES ('U1', 'Asha Nair') ON CONFLICT DO NOTHING")
        ' The six statements run as one command and share its parameters; @p6 and @p5 carry
        ' emailReq and payerEAuth into both payer rows.
        Scalar("INSERT INTO doctor VALUES (@p0, 'Dr. Omar Khan');" &
               "INSERT INTO patient VALUES (@p1, 'JOHN SMITH');" &
               "INSERT INTO payer VALUES (@p2, 'I', 'Gulf Insurance ' || @p4, 'PO Box 1', 'Deira', '04-111', 'claims-' || @p4 || '@gulf.test', @p6, @p5);" &
               "INSERT INTO payer VALUES (@p3, 'T', 'Care TPA ' || @p4, 'PO Box 2', 'Bur Dubai', '04-222', 'tpa-' || @p4 || '@care.test', @p6, @p5);" &
               "INSERT INTO visit VALUES ('V' || @p4, @p1, @p0, NULL, '2026-12-01 10:00', NULL);" &
               "INSERT INTO diagnosis VALUES ('V' || @p4, 1, 'K35.8')",
               "D" & k, "P" & k, "IN" & k, "TP" & k, k, payerEAuth, emailReq)
        ' RETURNING gives the new request's serial, which every row that follows is tied to.
        Dim slno As Integer = Scalar("INSERT INTO proc_request (pt_no, vsc_slno, ipop, do_code, in_code, tp_code, poc_name, poc_type, ins_policyno, ouc_desc, ins_date, ins_priority, scc_desc)" &
               " VALUES (@p1, 'V' || @p4, 'OP', @p0, @p2, @p3, 'Gold Plan', 'I', 'POL-555', 'Outpatient Desk', '2026-12-10', 'H', 'Scheme A') RETURNING ins_slno",
               "D" & k, "P" & k, "IN" & k, "TP" & k, k)
        ' Net amount is the rate less the discount, for example 12500 less 10% gives 11250. The
        ' claim file is linked to the lower query-log serial (the ask), and the approval file to
        ' the higher one (the reply).
        Scalar("INSERT INTO proc_request_line (ins_slno, sino, pd_code, cpt_code, pcc_desc, pdc_alias, pdc_desc, prn_qty, scn_oprate, scn_discountper, netamnt) VALUES" &
               " (@p0, 1, 'PD1', '44950', 'SURGERY', 'APP01', 'APPENDECTOMY LAPAROSCOPIC', 1, 12500, 10, 11250)," &
               " (@p0, 2, 'PD2', '74177', 'RADIOLOGY', 'CT02', 'CT ABDOMEN', 1, 1800.5, 0, 1800.5);" &
               "INSERT INTO query_log (ins_slno, iqc_status, type, usc_code, query, filepath, iqc_queryaskto, qdatetime) VALUES" &
               " (@p0, 'I', 'ASK', 'U1', 'Please attach the CT report', 'ct.pdf', 'D', '2026-12-10 09:15:00')," &
               " (@p0, 'E', 'REP', 'U1', 'CT report attached', NULL, 'D', '2026-12-10 14:07:09');" &
               "INSERT INTO request_file (ins_slno, file_type, file_name, idc_status, iqc_slno) VALUES" &
               " (@p0, 'C', 'claim1.pdf', 'N', (SELECT min(iqc_slno) FROM query_log WHERE ins_slno = @p0))," &
               " (@p0, 'A', 'approval1.pdf', 'N', (SELECT max(iqc_slno) FROM query_log WHERE ins_slno = @p0))", slno)
        Return (slno, "P" & k, k)
    End Function
End Module

''' <summary>A browser's side of the site: cookies, form posts with view state, web method calls.</summary>
Public Class Browser
    Public Const Base As String = "http://127.0.0.1:8080"
    Public Const PageUrl As String = Base & "/Insurance/ProcedureDetailsViewToSend.aspx"
    ''' <summary>
    ''' Every request of one Browser shares this cookie container, so the session cookie set at
    ''' sign-in goes with all later requests.
    ''' </summary>
    Public ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.Timeout = TimeSpan.FromMinutes(5)}
    Public Html As String
    Public Url As String

    Public Shared Function SignedIn() As Browser
        Dim b As New Browser
        ' Signs in as user U1 of hospital 1 through the query string; the cookies this sets stay
        ' in Client.
        b.Get(Base & "/Login.aspx?UserCode=U1&hoCode=1")
        Return b
    End Function

    Public Function [Get](address As String) As String
        Dim response = Client.GetAsync(address).Result
        ' HttpClient follows redirects, so Url is the address the page finally came from, and the
        ' next Post goes back there.
        Url = response.RequestMessage.RequestUri.ToString()
        Html = response.Content.ReadAsStringAsync().Result
        Return Html
    End Function

    Public Function Open(r As (SlNo As Integer, PtNo As String, Key As String), Optional status As String = "N") As String
        Return [Get]($"{PageUrl}?SlNo={r.SlNo}&Pt_No={r.PtNo}&Status={status}")
    End Function

    ''' <summary>The form's fields as the browser would post them, from the last page.</summary>
    Public Function Fields() As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)
        ' Submit, button and file inputs are skipped, because a browser posts only the clicked
        ' button; hidden fields such as the view state are kept.
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim name = Attr(m.Value, "name"), type = Attr(m.Value, "type")
            If name IsNot Nothing AndAlso type <> "submit" AndAlso type <> "button" AndAlso type <> "file" Then form(name) = If(Attr(m.Value, "value"), "")
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.Singleline)
            form(Attr(m.Groups(1).Value, "name")) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For Each m As Match In Regex.Matches(Html, "<select\b([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            ' Uses the selected option, or else the first option's value, as a browser would.
            Dim chosen = Regex.Match(m.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            form(Attr(m.Groups(1).Value, "name")) = If(chosen.Success, chosen.Groups(1).Value, Regex.Match(m.Groups(2).Value, "value=""([^""]*)""").Groups(1).Value)
        Next
        Return form
    End Function

    Private Shared Function Attr(tag As String, name As String) As String
        ' Matches only an attribute preceded by whitespace with a double-quoted value; any other
        ' form reads as Nothing.
        Dim m = Regex.Match(tag, "\s" & name & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ''' <summary>Posts the form back with these values, the named button (or __EVENTTARGET) and files.</summary>
    Public Function Post(values As Dictionary(Of String, String), Optional button As String = Nothing, Optional target As String = Nothing,
                         Optional files As Dictionary(Of String, (Name As String, Content As Byte())) = Nothing) As String
        Dim form = Fields()
        For Each kv In values : form(kv.Key) = kv.Value : Next
        ' Adding the button's name to the form is what marks that button as clicked; its value is
        ' arbitrary.
        If button IsNot Nothing Then form(button) = "x"
        If target IsNot Nothing Then form("__EVENTTARGET") = target
        Dim body As New MultipartFormDataContent()
        ' Every field is sent as a multipart part; each file is then added as a part with its file
        ' name.
        For Each kv In form : body.Add(New StringContent(kv.Value), kv.Key) : Next
        For Each kv In If(files, New Dictionary(Of String, (Name As String, Content As Byte())))
            body.Add(New ByteArrayContent(kv.Value.Content), kv.Key, kv.Value.Name)
        Next
        ' Posts to Url from the last Get, not to PageUrl, and updates only Html.
        Html = Client.PostAsync(Url, body).Result.Content.ReadAsStringAsync().Result
        Return Html
    End Function

    ''' <summary>Calls a web method of the page with a JSON body; gives back the "d" of the answer as JSON text.</summary>
    Public Function Method(name As String, json As String) As String
        Dim response = Client.PostAsync(PageUrl & "/" & name, New StringContent(json, Encoding.UTF8, "application/json")).Result
        ' The answer wraps the web method's result in a property named d; GetRawText returns that
        ' value as JSON, so a string result keeps its quotes.
        Return System.Text.Json.JsonDocument.Parse(response.Content.ReadAsStringAsync().Result).RootElement.GetProperty("d").GetRawText()
    End Function

    ''' <summary>The inner text of the element with this id on the last page.</summary>
    Public Function Text(id As String) As String
        ' Captures from the element's start up to the first closing tag of any kind, child tags
        ' included, then decodes entities and trims.
        Return WebUtility.HtmlDecode(Regex.Match(Html, "id=""" & id & """[^>]*>(.*?)</", RegexOptions.Singleline).Groups(1).Value).Trim()
    End Function
End Class
