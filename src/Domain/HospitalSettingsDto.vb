Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>The hospital's settings.</summary>
    Public Class HospitalSettingsDto
        ''' <summary>Whether the allergy lists show their Remarks columns.</summary>
        Public Property ShowRemarksinAllergy As Boolean
    End Class
End Namespace
