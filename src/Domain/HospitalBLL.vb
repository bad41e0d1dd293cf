Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    Public Class HospitalBLL
        ''' <summary>The records of the hospital that the criteria name.</summary>
        Public Function Retrieve(ByVal criteria As Criteria) As List(Of HospitalDto)
            ' criteria.HoCode must already be set by GetCriteria; when it is Nothing it binds as
            ' NULL, no row matches, and the list is empty.
            Dim rows As DataTable = New ClassDbFunctions().GetDataTable("SELECT * FROM hospital WHERE ho_code = @p0::integer", criteria.HoCode)
            ' ToString turns NULL columns into "", and a NULL smtpport becomes 25. The sender ids
            ' are left for the caller to fill.
            Return rows.Rows.Cast(Of DataRow)().Select(Function(r) New HospitalDto With {
                .HospitalName = r("hospitalname").ToString(), .HospitalAddress1 = r("hospitaladdress1").ToString(),
                .HospitalAddress2 = r("hospitaladdress2").ToString(), .HospitalAddress3 = r("hospitaladdress3").ToString(),
                .HospitalAddress4 = r("hospitaladdress4").ToString(), .mailserverip = r("mailserverip").ToString(),
                .smtpport = If(IsDBNull(r("smtpport")), 25, r("smtpport")), .flashmail = r("flashmail").ToString(),
                .mailidpwd = r("mailidpwd").ToString(), .sslenable = r("sslenable").ToString()}).ToList()
        End Function
    End Class
End Namespace
