Namespace Cylaza.Mediware.CAS.Domain

    Public Class EclaimResubmissionBLL
    End Class

    Public Class PhyFileBLL
    End Class
End Namespace
