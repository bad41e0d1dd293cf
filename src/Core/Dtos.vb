Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>What a BLL's Retrieve is asked for: the signed-in hospital.</summary>
    Public Class Criteria
        ''' <summary>
        ''' Holds the session value unchanged, and stays Nothing until GetCriteria runs or when the
        ''' session has no hoCode. HospitalBLL.Retrieve casts it with ::integer; Nothing binds as
        ''' NULL and matches no hospital.
        ''' </summary>
        Public Property HoCode As Object

        Public Sub GetCriteria()
            HoCode = HttpContext.Current.Session("hoCode")
        End Sub
    End Class

    Public Class HospitalDto
        Public Property HospitalName As String
        Public Property HospitalAddress1 As String
        Public Property HospitalAddress2 As String
        Public Property HospitalAddress3 As String
        Public Property HospitalAddress4 As String
        Public Property mailserverip As String
        Public Property smtpport As Integer
        Public Property flashmail As String
        Public Property mailidpwd As String
        Public Property sslenable As String
        ''' <summary>
        ''' HospitalBLL.Retrieve does not fill the two sender ids; the page sets them from the
        ''' SENDERID and PHSENDERID e-claim settings. Generate_eAuthorization writes
        ''' HospitalSenderID as the header's Sender.
        ''' </summary>
        Public Property HospitalSenderID As String
        Public Property HospitalPhSenderID As String
    End Class

    Public Class HospitalSettingsDto
        Public Property FtpImagePath As String
        Public Property FtpUserName As String
        Public Property FtpPassword As String
        Public Property WebImagePath As String
    End Class

    ''' <summary>Whether e-authorization applies to the clinic, the insurer and the TPA ("Y"/"N").</summary>
    Public Class InsEAuthorsation
        ''' <summary>
        ''' EauthFlag sets each flag to "N" when the database value is NULL.
        ''' </summary>
        Public Property ClinicFlag As String
        Public Property InsuranceFlag As String
        Public Property TPAFlag As String
    End Class

    ''' <summary>A visit (OP consultation) as the e-authorization needs it.</summary>
    Public Class OpConsultDto
        Public Property DoctorCode As String
        Public Property VisitSlNo As String
        Public Property PatientNo As String
        Public Property UserCode As String
        Public Property eAuthFileName As String
        Public Property VisitDate As DateTime
        ''' <summary>
        ''' Read from the visit's eauth_id; the page overwrites it with the id
        ''' Generate_eAuthorization hands back before it stores or clears it.
        ''' </summary>
        Public Property eAuthID As String
    End Class

    ''' <summary>
    ''' Has no members; the page only ever passes an empty list of it.
    ''' </summary>
    Public Class CeedDto
    End Class
End Namespace
