Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Support.UI
Imports Xunit

''' <summary>The page in Debian's headless Chromium, as a user works it.</summary>
Public Class BrowserTests
    <Fact>
    Public Sub AsksAttachesDeletesSendsAndShowsTheCeedResponse()
        ' The hospital-wide flag and the request's payer flag are both Y before the page opens, so
        ' the send at the end runs with e-authorization on.
        Scalar("UPDATE hospital SET eauth_flag = 'Y'")
        Dim r = NewRequest(payerEAuth:="Y")
        Dim options As New ChromeOptions With {.BinaryLocation = "/usr/bin/chromium"}
        ' The extra switches stop background fetches, updates and sync, so the browser log checked
        ' at the end holds mostly the page's own messages.
        options.AddArguments("--headless", "--no-sandbox", "--disable-gpu", "--disable-quic", "--no-first-run", "--disable-background-networking", "--disable-component-update", "--disable-sync")
        options.SetLoggingPreference(LogType.Browser, LogLevel.All)
        Using driver As New ChromeDriver(ChromeDriverService.CreateDefaultService("/usr/bin", "chromedriver"), options)
            Dim wait As New WebDriverWait(driver, TimeSpan.FromSeconds(30))
            ' EscapeDataString encodes the ? and & of the target address so they stay inside
            ' ReturnUrl instead of becoming parameters of the login URL.
            driver.Navigate().GoToUrl(Browser.Base & "/Login.aspx?UserCode=U1&hoCode=1&ReturnUrl=" & Uri.EscapeDataString($"/Insurance/ProcedureDetailsViewToSend.aspx?SlNo={r.SlNo}&Pt_No={r.PtNo}&Status=N"))
            Dim message = Function() driver.FindElement(By.Id("divMessage")).Text

            driver.FindElement(By.CssSelector("#op_Status option[value='I']")).Click()
            driver.FindElement(By.Id("txtQuery")).Clear()
            driver.FindElement(By.Id("txtQuery")).SendKeys("Is the MRI needed?")
            driver.FindElement(By.Id("btSave")).Click()
            ' WebDriverWait polls until the condition holds and throws after the 30 seconds set
            ' above, since the save answer comes back asynchronously.
            wait.Until(Function(d) message().Contains("Saved successfully."))

            Dim scan = IO.Path.Combine(IO.Path.GetTempPath(), "scan.pdf")
            ' The file only needs a PDF header and a .pdf name; its content is not a real PDF.
            IO.File.WriteAllText(scan, "%PDF-1.4 scan")
            ' Ids are matched by suffix because grid row controls carry container prefixes; _0 is
            ' the first row.
            driver.FindElement(By.CssSelector("img[id$='_btn_addFile_0']")).Click()
            driver.FindElement(By.Id("proc_fileupload")).SendKeys(scan)
            wait.Until(Function(d) d.FindElement(By.CssSelector("a[id$='_lnk_procviewFile_0']")).Displayed)
            ' The link ends in the patient number joined to the file name, as in {PtNo}scan.pdf,
            ' under that patient's ProcedureRequestFiles folder.
            Assert.EndsWith($"/PatientDocs/{r.PtNo}/ProcedureRequestFiles/{r.PtNo}scan.pdf", driver.FindElement(By.CssSelector("a[id$='_lnk_procviewFile_0']")).GetAttribute("href"))

            driver.FindElement(By.CssSelector("#gridclaimfile_list img.filedelete")).Click()
            ' FindElements returns an empty list instead of throwing, so the wait ends once no
            ' filename input holds claim1.pdf.
            wait.Until(Function(d) d.FindElements(By.CssSelector("input[id*='txt_cl_filename'][value='claim1.pdf']")).Count = 0)

            driver.FindElement(By.CssSelector("#op_Status option[value='S']")).Click()
            driver.FindElement(By.Id("txtRemarks")).SendKeys("Needs approval")
            driver.FindElement(By.Id("btSave")).Click()
            wait.Until(Function(d) d.FindElement(By.Id("btnCeed")).Displayed)
            Assert.Equal(r.PtNo & "scan.pdf", CStr(Scalar("SELECT inc_filepath FROM proc_request_line WHERE ins_slno = @p0 AND sino = 1", r.SlNo)))
            driver.FindElement(By.Id("btnCeed")).Click()
            wait.Until(Function(d) d.FindElement(By.Id("divCeedResponse")).Text.Contains(" accepted"))

            ' Severe messages about jquery-filestyle, favicon.ico or dialog not being a function
            ' are left out; any other severe console message fails the test.
            Dim errors = driver.Manage().Logs.GetLog(LogType.Browser).Where(Function(l) l.Level = LogLevel.Severe AndAlso Not l.Message.Contains("jquery-filestyle") AndAlso Not l.Message.Contains("favicon.ico") AndAlso Not l.Message.Contains("dialog is not a function"))
            Assert.Empty(errors.Select(Function(l) l.Message))
        End Using
    End Sub
End Class
