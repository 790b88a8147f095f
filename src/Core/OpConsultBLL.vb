Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>The outpatient consultation of a patient's visit to a doctor.</summary>
    Public Class OpConsultBLL
        Private Const ConsultationOfVisit As String = " FROM OpConsultation WHERE VisitNo = @p0 AND PatientNo = @p1 AND DoctorCode = @p2"

        ''' <summary>The visit's consultation; OpnKey is 0 when the visit has none.
        ''' <paramref name="flag"/> is taken as callers pass it; the look-up does not depend on it.</summary>
        Public Function GetOpConsultation(visitNo As String, patientNo As String, doctorCode As String, Optional flag As String = "") As OpConsultDto
            Dim key As Object = DataAccess.Scalar("SELECT OpnKey" & ConsultationOfVisit, visitNo, patientNo, doctorCode)
            Return New OpConsultDto With {.OpnKey = If(key Is Nothing, 0, CLng(key)), .VisitSlNo = visitNo, .PatientNo = patientNo, .DoctorCode = doctorCode}
        End Function

        ''' <summary>Creates the visit's consultation, with its visit date and the user who made it.</summary>
        Public Sub Save(dto As OpConsultDto)
            DataAccess.Execute("INSERT INTO OpConsultation (VisitNo, PatientNo, DoctorCode, VisitDate, UserCode) VALUES (@p0, @p1, @p2, @p3, @p4)",
                               dto.VisitSlNo, dto.PatientNo, dto.DoctorCode, dto.VisitDate, dto.UserCode)
        End Sub

        ''' <summary>False when the visit's consultation is locked.</summary>
        Public Function IsEditable(visitNo As String, patientNo As String, doctorCode As String) As Boolean
            Dim locked As Object = DataAccess.Scalar("SELECT Locked" & ConsultationOfVisit, visitNo, patientNo, doctorCode)
            Return locked Is Nothing OrElse Not CBool(locked)
        End Function
    End Class
End Namespace
