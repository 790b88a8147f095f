Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>A doctor's own settings.</summary>
    Public Class DoctorSettingsDto
        ''' <summary>Whether a new drug allergy row starts as an external medicine.</summary>
        Public Property ExternalMedicineDefault As Boolean
    End Class
End Namespace
