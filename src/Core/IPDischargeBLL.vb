Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Discharges of admitted (in-patient) patients.</summary>
    Public Class IPDischargeBLL
        ''' <summary>The discharge status of the admission; empty while it is not discharged.</summary>
        Public Function CheckDischarge(ipNo As String) As String
            Return If(CStr(DataAccess.Scalar("SELECT Status FROM IPDischarge WHERE IPNo = @p0", ipNo)), "")
        End Function
    End Class
End Namespace
