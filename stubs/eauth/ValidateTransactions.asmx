<%-- Stand-in for the e-authorization web service: checks the login, validates the uploaded XML, answers errors as a CSV report, keeps what it accepted under App_Data. --%>
<%@ WebService Language="VB" Class="ValidateTransactions" %>

Imports System
Imports System.Collections.Generic
Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Services
Imports System.Xml.Linq
Imports Microsoft.VisualBasic

<WebService(Namespace:="http://tempuri.org/")>
Public Class ValidateTransactions
    Inherits WebService

    ' Report lines: No,File,Object,Element,Value,Code,Description (a header line first, lines split by CR).
    Private report As New List(Of String)
    Private reportFile As String = ""

    ''' <summary>
    ''' Returns 1 (request accepted, message names the id), 2 (cancellation accepted, empty message),
    ''' -1 login failed, -2 file rejected, -3 file not XML. Any refusal comes with the CSV report.
    ''' </summary>
    <WebMethod()>
    Public Function UploadTransaction(ByVal login As String, ByVal pwd As String, ByVal fileContent() As Byte, ByVal fileName As String,
                                      ByRef errorMessage As String, ByRef errorReport() As Byte) As Integer
        errorMessage = ""
        errorReport = Nothing
        reportFile = fileName

        If login <> ConfigurationManager.AppSettings("Login") OrElse pwd <> ConfigurationManager.AppSettings("Password") Then
            AddError("Login", "Login", login, "LOGIN", "Login name or password is wrong")
            Return Refuse(-1, "Login failed", errorMessage, errorReport)
        End If

        Dim root As XElement
        Try
            root = XDocument.Load(New MemoryStream(fileContent)).Root
        Catch ex As Exception
            AddError("File", "File", "", "XML", "The file is not well-formed XML")
            Return Refuse(-3, "File is not well-formed XML", errorMessage, errorReport)
        End Try

        Dim auth As XElement = Nothing
        If root.Name.LocalName <> "EAuthFile" Then
            AddError("File", root.Name.LocalName, "", "INVALID", "Root element must be EAuthFile")
        Else
            Dim header As XElement = root.Element("Header")
            Required(header, "Header", "Sender")
            Required(header, "Header", "Payer")
            CheckDate(header, "Header", "Created")
            Dim disposition As String = Required(header, "Header", "Disposition")
            If disposition <> "" AndAlso disposition <> "TEST" AndAlso disposition <> "PRODUCTION" Then
                AddError("Header", "Disposition", disposition, "INVALID", "Disposition must be TEST or PRODUCTION")
            End If
            auth = root.Element("Authorization")
            If auth Is Nothing Then AddError("File", "Authorization", "", "MISSING", "Authorization is missing")
        End If
        If auth Is Nothing Then Return Refuse(-2, "File rejected: " & report.Count & " error(s)", errorMessage, errorReport)

        Dim kind As String = Required(auth, "Authorization", "Kind")
        Dim id As String = Required(auth, "Authorization", "AuthID")
        If id <> "" AndAlso Not Regex.IsMatch(id, "^[A-Za-z0-9_-]{1,64}$") Then
            AddError("Authorization", "AuthID", id, "INVALID", "AuthID must be 1 to 64 letters digits - or _")
            id = ""
        End If
        Dim held As String = Path.Combine(Folder("Authorizations"), id & ".xml")

        If kind = "Request" Then
            If id <> "" AndAlso File.Exists(held) Then AddError("Authorization", "AuthID", id, "DUPLICATE", "Authorization is already held")
            Required(auth.Element("Patient"), "Patient", "Number")
            Required(auth.Element("Patient"), "Patient", "PolicyNo")
            Required(auth.Element("Clinician"), "Clinician", "Code")
            CheckDate(auth, "Authorization", "VisitDate")
            Dim diagnoses As Integer = 0
            If auth.Element("Diagnoses") IsNot Nothing Then
                For Each diagnosis As XElement In auth.Element("Diagnoses").Elements("Diagnosis")
                    If diagnosis.Value.Trim() = "" Then AddError("Diagnoses", "Diagnosis", "", "MISSING", "Diagnosis code is empty") Else diagnoses += 1
                Next
            End If
            If diagnoses = 0 Then AddError("Authorization", "Diagnoses", "", "MISSING", "At least one diagnosis is required")
            Dim activities As Integer = 0
            If auth.Element("Activities") IsNot Nothing Then
                For Each activity As XElement In auth.Element("Activities").Elements("Activity")
                    activities += 1
                    Dim name As String = "Activity " & activities
                    Required(activity, name, "Code")
                    CheckNumber(activity, name, "Quantity", False)
                    CheckNumber(activity, name, "Net", True)
                Next
            End If
            If activities = 0 Then AddError("Authorization", "Activities", "", "MISSING", "At least one activity is required")
        ElseIf kind = "Cancellation" Then
            If id <> "" AndAlso Not File.Exists(held) Then AddError("Authorization", "AuthID", id, "UNKNOWN", "No authorization with this ID is held")
        ElseIf kind <> "" Then
            AddError("Authorization", "Kind", kind, "INVALID", "Kind must be Request or Cancellation")
        End If

        If report.Count > 0 Then Return Refuse(-2, "File rejected: " & report.Count & " error(s)", errorMessage, errorReport)

        If kind = "Request" Then
            File.WriteAllBytes(held, fileContent)
            errorMessage = "Authorization " & id & " accepted"
            Return 1
        Else
            Dim cancelled As String = Path.Combine(Folder("Cancelled"), id & ".xml")
            If File.Exists(cancelled) Then File.Delete(cancelled)
            File.Move(held, cancelled)
            ' The caller counts any message on a cancellation as a failure: none on success.
            Return 2
        End If
    End Function

    Private Function Folder(ByVal name As String) As String
        Dim result As String = Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data", name)
        Directory.CreateDirectory(result)
        Return result
    End Function

    Private Sub AddError(ByVal objectName As String, ByVal element As String, ByVal value As String, ByVal code As String, ByVal description As String)
        report.Add(String.Join(",", {CStr(report.Count + 1), Clean(reportFile), objectName, element, Clean(value), code, description}))
    End Sub

    Private Shared Function Clean(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace(",", " ").Replace(vbCr, " ").Replace(vbLf, " ")
    End Function

    ''' <summary>The element's text, or "" with a MISSING line when the element (or its parent) is absent or empty.</summary>
    Private Function Required(ByVal parent As XElement, ByVal objectName As String, ByVal element As String) As String
        Dim value As String = ""
        If parent IsNot Nothing AndAlso parent.Element(element) IsNot Nothing Then value = parent.Element(element).Value.Trim()
        If value = "" Then AddError(objectName, element, "", "MISSING", element & " is missing or empty")
        Return value
    End Function

    Private Sub CheckDate(ByVal parent As XElement, ByVal objectName As String, ByVal element As String)
        Dim value As String = Required(parent, objectName, element)
        Dim parsed As DateTime
        If value <> "" AndAlso Not DateTime.TryParseExact(value, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then
            AddError(objectName, element, value, "INVALID", element & " must be a date yyyy-MM-ddTHH:mm:ss")
        End If
    End Sub

    Private Sub CheckNumber(ByVal parent As XElement, ByVal objectName As String, ByVal element As String, ByVal zeroAllowed As Boolean)
        Dim value As String = Required(parent, objectName, element)
        Dim parsed As Decimal
        If value <> "" AndAlso (Not Decimal.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, parsed) OrElse parsed < 0 OrElse (parsed = 0 AndAlso Not zeroAllowed)) Then
            AddError(objectName, element, value, "INVALID", element & If(zeroAllowed, " must be a number not below 0", " must be a number above 0"))
        End If
    End Sub

    Private Function Refuse(ByVal code As Integer, ByVal message As String, ByRef errorMessage As String, ByRef errorReport() As Byte) As Integer
        errorMessage = message
        errorReport = Encoding.ASCII.GetBytes("No,File,Object,Element,Value,Code,Description" & vbCr & String.Join(vbCr, report))
        Return code
    End Function
End Class
