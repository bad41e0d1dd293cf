Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    Public Class SettingsBLL
        ''' <summary>Where the hospital's files are kept (FTP) and the web address they are opened under.</summary>
        Public Function GetHospitalSettings() As HospitalSettingsDto
            Dim row As DataRow = New ClassDbFunctions().GetDataTable("SELECT * FROM " & HospitalRow, HospitalCode()).Rows(0)
            Return New HospitalSettingsDto With {.FtpImagePath = row("ftp_imagepath").ToString(), .FtpUserName = row("ftp_username").ToString(),
                .FtpPassword = row("ftp_password").ToString(), .WebImagePath = row("hoc_web_imagepath").ToString()}
        End Function

        ''' <summary>The e-claim settings: rows PARAMID, PARAMVALUE.</summary>
        Public Function GetEClaimSettings() As DataTable
            Return New ClassDbFunctions().GetDataTable("SELECT e.paramid, e.paramvalue FROM eclaim_settings e JOIN " & HospitalRow & " ON h.ho_code = e.ho_code ORDER BY e.paramid", HospitalCode())
        End Function
    End Class
End Namespace
