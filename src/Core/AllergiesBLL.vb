Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>A patient's recorded allergies: drug allergies, other allergies (with a type code
    ''' F/S/P/E/O) and "No Known Allergies" (no type, OtherAllergy = NKA).</summary>
    Public Class AllergiesBLL
        Private Const ExternalMedicineFlag As String = "CASE WHEN COALESCE(ExtMedGenericCode, '') <> '' OR COALESCE(ExtMedicineCode, '') <> '' THEN 'Y' ELSE 'N' END AS ExternalMedicine"
        Private Const DrugColumns As String = "SlNo AS SL, GenericName, MedicineItem, GenericCode, ItemCode, " & ExternalMedicineFlag & ", ExtMedGenericCode AS ExGenCode, ExtMedicineCode AS ExtMedCode, Remarks"

        ''' <summary>At most <paramref name="count"/> of the patient's allergies, in the order they were saved:
        ''' type "D" the drug allergies, "X" the other allergies, anything else all of them.</summary>
        Public Function RetrieveAsDt(patientNo As String, count As Integer, type As String) As DataTable
            Select Case type
                Case "D"
                    Return DataAccess.Table("SELECT " & DrugColumns & " FROM Allergies WHERE PatientNo = @p0 AND AllergyType IS NULL AND COALESCE(OtherAllergy, '') = '' ORDER BY SlNo LIMIT @p1", patientNo, count)
                Case "X"
                    Return DataAccess.Table("SELECT t.Name AS ALGYTYPE, a.OtherAllergy, a.AllergyType AS ALLERGYTYPE, a.Remarks FROM Allergies a LEFT JOIN AllergyType t ON t.Code = a.AllergyType WHERE a.PatientNo = @p0 AND a.AllergyType IS NOT NULL ORDER BY a.SlNo LIMIT @p1", patientNo, count)
                Case Else
                    Return DataAccess.Table("SELECT " & DrugColumns & ", AllergyType AS ALLERGYTYPE, COALESCE(OtherAllergy, '') AS OtherAllergy FROM Allergies WHERE PatientNo = @p0 ORDER BY SlNo LIMIT @p1", patientNo, count)
            End Select
        End Function

        ''' <summary>Replaces all of the patient's recorded allergies by <paramref name="allergies"/>, in one transaction.
        ''' The page doubles single quotes in MedicineItem, OtherAllergy and Remarks; they are stored as typed.</summary>
        Public Function Save(patientNo As String, allergies As List(Of AllergiesDto), doctorCode As String, visitNo As String) As Boolean
            Using connection As DbConnection = DataAccess.Open(), transaction As DbTransaction = connection.BeginTransaction()
                DataAccess.Command(connection, "DELETE FROM Allergies WHERE PatientNo = @p0", patientNo).ExecuteNonQuery()
                Dim slNo As Integer = 0
                For Each dto As AllergiesDto In allergies
                    slNo += 1
                    DataAccess.Command(connection,
                        "INSERT INTO Allergies (PatientNo, SlNo, GenericCode, GenericName, ItemCode, MedicineItem, ExtMedGenericCode, ExtMedicineCode, AllergyType, OtherAllergy, Remarks, DoctorCode, VisitNo, UserCode, EditDate) " &
                        "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14)",
                        patientNo, slNo, dto.GenericCode, dto.GenericName, dto.ItemCode, Unquote(dto.MedicineItem), dto.ExtMedGenericCode, dto.ExtMedicineCode,
                        If(String.IsNullOrEmpty(dto.AllergyType), Nothing, dto.AllergyType), Unquote(dto.OtherAllergy), Unquote(dto.Remarks),
                        doctorCode, visitNo, dto.UserCode, dto.EditDate).ExecuteNonQuery()
                Next
                transaction.Commit()
            End Using
            Return True
        End Function

        Private Shared Function Unquote(text As String) As String
            Return text?.Replace("''", "'")
        End Function
    End Class
End Namespace
