Imports System.IO

''' <summary>Functions that every page of the application shares.</summary>
Public Class GenFunction

    ''' <summary>Sends a visitor with no signed-in user to the sign-in page and ends the request.</summary>
    Public Sub CheckSession()
        Dim context As HttpContext = HttpContext.Current
        If context.Session Is Nothing OrElse context.Session("UserCode") Is Nothing Then
            context.Response.Redirect("~/Login.aspx?ReturnUrl=" & HttpUtility.UrlEncode(context.Request.RawUrl), True)
        End If
    End Sub

    ''' <summary>Appends a time-stamped line with the message and the exception to the log file.</summary>
    Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal s1 As String, ByVal s2 As String)
        Dim folder As String = HttpRuntime.AppDomainAppPath & ConfigurationManager.AppSettings("LogFolder")
        Directory.CreateDirectory(folder)
        File.AppendAllText(Path.Combine(folder, "ErrorLog.txt"), DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & " " & message & " " & s1 & " " & s2 & If(ex Is Nothing, "", " " & ex.ToString()) & Environment.NewLine)
    End Sub

    ''' <summary>Registers a client script on the page, as the page's own RunScript does.</summary>
    Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal addScriptTag As Boolean)
        If addScriptTag Then
            script = "$(document).ready(function() {   " & script & "});"
        End If
        ScriptManager.RegisterClientScriptBlock(page, page.GetType, DateTime.Now.ToString("yyyyMMddHHmmss") & CStr(Rnd(1500)), script, True)
    End Sub
End Class
