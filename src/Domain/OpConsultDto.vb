Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>The outpatient consultation of a visit; OpnKey is 0 when the visit has none.</summary>
    Public Class OpConsultDto
        Public Property OpnKey As Long
        Public Property VisitSlNo As String
        Public Property PatientNo As String
        Public Property DoctorCode As String
        Public Property VisitDate As Date
        Public Property UserCode As String
    End Class
End Namespace
