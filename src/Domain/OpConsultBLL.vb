Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    Public Class OpConsultBLL
        ''' <summary>The visit of the patient, as the e-authorization needs it.</summary>
        Public Function GetOpConsultation(ByVal visitNo As String, ByVal ptNo As String, ByVal doctor As String, ByVal flag As String) As OpConsultDto
            ' The visit must exist for that patient, because Rows(0) throws on an empty result.
            Dim row As DataRow = New ClassDbFunctions().GetDataTable("SELECT * FROM visit WHERE vsc_slno = @p0 AND pt_no = @p1", visitNo, ptNo).Rows(0)
            ' An empty doctor falls back to the visit's own do_code. The null-conditional
            ' operators make UserCode "" when there is no request context or session.
            Return New OpConsultDto With {.VisitSlNo = row("vsc_slno").ToString(), .PatientNo = row("pt_no").ToString(),
                .DoctorCode = If(doctor = "", row("do_code").ToString(), doctor), .VisitDate = row("visit_date"),
                .eAuthID = row("eauth_id").ToString(), .UserCode = If(HttpContext.Current?.Session?("UserCode"), "").ToString()}
        End Function
    End Class

    Public Class InvestigationBLL
        ''' <summary>Stores (True) or clears (False) the authorization id of the visit.</summary>
        Public Sub UpdateAuthorizationID(ByVal dto As OpConsultDto, ByVal store As Boolean)
            ' Clearing passes Nothing, which NewCommand binds as NULL; a later cancellation then
            ' reads the id back as "".
            Call New ClassDbFunctions().Execute("UPDATE visit SET eauth_id = @p0 WHERE vsc_slno = @p1", If(store, dto.eAuthID, Nothing), dto.VisitSlNo)
        End Sub
    End Class
End Namespace
