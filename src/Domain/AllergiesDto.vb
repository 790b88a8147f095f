Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>One recorded allergy of a patient: a drug (generic, brand, external medicine codes),
    ''' an other allergy (type code and details) or "No Known Allergies" (OtherAllergy = NKA, no type).</summary>
    Public Class AllergiesDto
        Public Property PatientNo As String
        Public Property GenericCode As String
        Public Property GenericName As String
        Public Property ItemCode As String
        Public Property MedicineItem As String
        Public Property ExtMedGenericCode As String
        Public Property ExtMedicineCode As String
        Public Property AllergyType As String
        Public Property OtherAllergy As String
        Public Property Remarks As String
        Public Property UserCode As String
        Public Property EditDate As Date
    End Class
End Namespace
