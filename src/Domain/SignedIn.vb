Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>The hospital of the signed-in user, for the settings that are kept per hospital.</summary>
    Friend Module SignedIn
        ''' <summary>Session("hoCode"), or DBNull where the request has no session (web methods).</summary>
        Friend Function HospitalCode() As Object
            Dim context As HttpContext = HttpContext.Current
            If context Is Nothing OrElse context.Session Is Nothing OrElse context.Session("hoCode") Is Nothing Then Return DBNull.Value
            Return CInt(context.Session("hoCode"))
        End Function

        ''' <summary>The hospital row: the signed-in one, else the first.</summary>
        Friend Const HospitalRow As String = "(SELECT * FROM hospital WHERE ho_code = COALESCE(@p0::integer, ho_code) ORDER BY ho_code LIMIT 1) h"
    End Module
End Namespace
