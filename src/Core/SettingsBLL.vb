Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>The doctors' and the hospital's settings.</summary>
    Public Class SettingsBLL
        ''' <summary>The doctor's settings; all False when the doctor has none.</summary>
        Public Function GetDoctorSettings(doctorCode As String) As DoctorSettingsDto
            Dim value As Object = DataAccess.Scalar("SELECT ExternalMedicineDefault FROM DoctorSettings WHERE DoctorCode = @p0", doctorCode)
            ' Scalar returns Nothing both for a doctor with no row and for a null column, and
            ' either reads as False; a stored value goes through CBool, so 1 becomes True.
            Return New DoctorSettingsDto With {.ExternalMedicineDefault = value IsNot Nothing AndAlso CBool(value)}
        End Function

        Public Function GetHospitalSettings() As HospitalSettingsDto
            ' There is no WHERE clause, so the first row returned decides the setting, and no row
            ' at all means it is off.
            Dim value As Object = DataAccess.Scalar("SELECT ShowRemarksinAllergy FROM HospitalSettings")
            Return New HospitalSettingsDto With {.ShowRemarksinAllergy = value IsNot Nothing AndAlso CBool(value)}
        End Function
    End Class
End Namespace
