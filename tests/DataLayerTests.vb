''' <summary>
''' Exercises the data classes directly against one test database, checking results through their
''' own calls and through raw SQL. xUnit builds a single TestDatabase for the class and hands it to
''' every test, so rows stay visible across tests. Each test therefore keeps to its own patient,
''' doctor and admission codes.
''' </summary>
Public Class DataLayerTests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase

    Public Sub New(db As TestDatabase)
        Me.db = db
    End Sub

    ''' <summary>
    ''' External codes are empty strings, so the row reads ExternalMedicine N. AllergyType stays
    ''' Nothing, which Save stores as NULL, so RetrieveAsDt "D" counts the row as a drug.
    ''' </summary>
    Private Shared Function Drug(generic As String, genericCode As String, Optional brand As String = "", Optional itemCode As String = ".", Optional remarks As String = "") As AllergiesDto
        Return New AllergiesDto With {.GenericName = generic, .GenericCode = genericCode, .MedicineItem = brand, .ItemCode = itemCode, .ExtMedGenericCode = "", .ExtMedicineCode = "", .Remarks = remarks, .UserCode = "U1", .EditDate = Date.Today}
    End Function

    ''' <summary>
    ''' Every drug field is left Nothing; the AllergyType that is set is what puts the row under
    ''' RetrieveAsDt "X".
    ''' </summary>
    Private Shared Function Other(type As String, details As String, Optional remarks As String = "") As AllergiesDto
        Return New AllergiesDto With {.AllergyType = type, .OtherAllergy = details, .Remarks = remarks, .UserCode = "U1", .EditDate = Date.Today}
    End Function

    <Fact>
    Public Sub RetrieveAsDt_SplitsDrugAndOtherAllergiesInSavedOrder()
        Dim external As AllergiesDto = Drug("Aspirin", "", "Disprin 325", "")
        external.ExtMedGenericCode = "G004" : external.ExtMedicineCode = "B006"
        Dim bll As New AllergiesBLL
        bll.Save("R1", New List(Of AllergiesDto) From {Drug("Paracetamol", "G001", "Crocin 500", "B001", "rash"), external, Other("F", "PEANUT", "swelling"), Other("O", "LATEX")}, "D1", "V1")

        Dim drugs As DataTable = bll.RetrieveAsDt("R1", 50, "D")
        Assert.Equal({"SL", "GenericName", "MedicineItem", "GenericCode", "ItemCode", "ExternalMedicine", "ExGenCode", "ExtMedCode", "Remarks"}, drugs.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
        Assert.Equal({"Paracetamol|B001|N||rash", "Aspirin||Y|G004|"}, drugs.Rows.Cast(Of DataRow)().Select(Function(r) $"{r("GenericName")}|{r("ItemCode")}|{r("ExternalMedicine")}|{r("ExGenCode")}|{r("Remarks")}"))

        Dim others As DataTable = bll.RetrieveAsDt("R1", 50, "X")
        Assert.Equal({"Food Allergies|PEANUT|F|swelling", "Other Allergies |LATEX|O|"}, others.Rows.Cast(Of DataRow)().Select(Function(r) $"{r("ALGYTYPE")}|{r("OtherAllergy")}|{r("ALLERGYTYPE")}|{r("Remarks")}"))

        Dim all As DataTable = bll.RetrieveAsDt("R1", 50, "")
        Assert.Equal(4, all.Rows.Count)
        ' Row 0 is the first drug: its NULL type stays DBNull, while COALESCE turns its NULL
        ' OtherAllergy into an empty string.
        Assert.True(IsDBNull(all.Rows(0)("ALLERGYTYPE")))
        Assert.Equal("", all.Rows(0)("OtherAllergy"))
        ' LIMIT takes the count, so this returns 3 of the 4 rows: the first three by SlNo.
        Assert.Equal(3, bll.RetrieveAsDt("R1", 3, "").Rows.Count)
    End Sub

    <Fact>
    Public Sub Save_ReplacesThePatientsRowsAndStoresQuotesAsTyped()
        Dim bll As New AllergiesBLL
        bll.Save("R2", New List(Of AllergiesDto) From {Drug("Ibuprofen", "G003"), Other("P", "CAT")}, "D1", "V1")
        ' R3 is saved before R2 is replaced, to show that the DELETE in Save touches only its own
        ' patient's rows.
        bll.Save("R3", New List(Of AllergiesDto) From {Other("S", "POLLEN")}, "D1", "V1")
        Assert.True(bll.Save("R2", New List(Of AllergiesDto) From {Drug("Paracetamol", "G001", "O''Brien''s", "B001", "seen by O''Neil"), Other("E", "DUST''S", "a ''b''")}, "D2", "V2"))

        ' Each row has either a brand or other details, so the two share one field in the expected
        ' text; the doubled quotes come back single.
        Assert.Equal({"Paracetamol|O'Brien's|seen by O'Neil|D2|V2|U1", "|DUST'S|a 'b'|D2|V2|U1"}, db.Query("SELECT GenericName, MedicineItem, OtherAllergy, Remarks, DoctorCode, VisitNo, UserCode FROM Allergies WHERE PatientNo = 'R2' ORDER BY SlNo").Rows.Cast(Of DataRow)().Select(Function(r) $"{r(0)}|{r(1)}{r(2)}|{r(3)}|{r(4)}|{r(5)}|{r(6)}"))
        Assert.Equal(1L, db.Value("SELECT COUNT(*) FROM Allergies WHERE PatientNo = 'R3'"))
    End Sub

    <Fact>
    Public Sub NoKnownAllergies_IsStoredWithoutTypeAndReadBackAsNka()
        Dim bll As New AllergiesBLL
        ' An empty AllergyType is stored as NULL, so the NKA row is neither a drug (OtherAllergy
        ' is set) nor an other allergy (it has no type).
        bll.Save("R4", New List(Of AllergiesDto) From {New AllergiesDto With {.AllergyType = "", .OtherAllergy = "NKA", .UserCode = "U1", .EditDate = Date.Today}}, "D1", "V1")
        Dim all As DataTable = bll.RetrieveAsDt("R4", 50, "")
        Assert.True(IsDBNull(all.Rows(0)("ALLERGYTYPE")))
        Assert.Equal("NKA", all.Rows(0)("OtherAllergy"))
        Assert.Equal(0, bll.RetrieveAsDt("R4", 50, "D").Rows.Count)
        Assert.Equal(0, bll.RetrieveAsDt("R4", 50, "X").Rows.Count)
    End Sub

    <Fact>
    Public Sub OpConsultation_IsFoundAfterItIsCreatedAndLockedOnesAreNotEditable()
        Dim bll As New OpConsultBLL
        ' Before any insert, Scalar finds no row: OpnKey falls back to 0, and a missing
        ' consultation counts as editable.
        Assert.Equal(0L, bll.GetOpConsultation("V10", "R5", "D1").OpnKey)
        Assert.True(bll.IsEditable("V10", "R5", "D1"))

        bll.Save(New OpConsultDto With {.VisitSlNo = "V10", .PatientNo = "R5", .DoctorCode = "D1", .VisitDate = New Date(2026, 12, 15), .UserCode = "U1"})
        Assert.NotEqual(0L, bll.GetOpConsultation("V10", "R5", "D1", "N").OpnKey)
        ' A look-up by another doctor misses the row, since visit, patient and doctor must all
        ' match.
        Assert.Equal(0L, bll.GetOpConsultation("V10", "R5", "D2").OpnKey)
        Assert.Equal("2026-12-15|U1", String.Join("|", db.Query("SELECT date(VisitDate), UserCode FROM OpConsultation WHERE PatientNo = 'R5'").Rows(0).ItemArray))
        Assert.True(bll.IsEditable("V10", "R5", "D1"))

        db.Query("UPDATE OpConsultation SET Locked = 1 WHERE PatientNo = 'R5'")
        Assert.False(bll.IsEditable("V10", "R5", "D1"))
    End Sub

    <Fact>
    Public Sub CheckDischarge_IsEmptyUntilTheAdmissionIsDischarged()
        db.Query("INSERT INTO IPDischarge (IPNo, Status) VALUES ('IP2', 'D')")
        Dim bll As New IPDischargeBLL
        Assert.Equal("", bll.CheckDischarge("IP1"))
        ' A Nothing IPNo is sent as DBNull; IPNo = NULL matches no row, so the answer is empty, as
        ' it is for an unknown admission.
        Assert.Equal("", bll.CheckDischarge(Nothing))
        Assert.Equal("D", bll.CheckDischarge("IP2"))
    End Sub

    <Fact>
    Public Sub Settings_DefaultToOffForAnUnknownDoctorAndFollowTheHospitalRow()
        db.Query("INSERT INTO DoctorSettings (DoctorCode, ExternalMedicineDefault) VALUES ('DE', 1)")
        Dim bll As New SettingsBLL
        Assert.False(bll.GetDoctorSettings("NOBODY").ExternalMedicineDefault)
        Assert.True(bll.GetDoctorSettings("DE").ExternalMedicineDefault)
        Assert.True(bll.GetHospitalSettings().ShowRemarksinAllergy)
    End Sub
End Class
