''' <summary>The page's jobs (shared/jobs.md) through the started site, as a browser posts them.</summary>
<Collection("site")>
Public Class PageTests
    ''' <summary>
    ''' The started site with its database; SignIn gives a signed-in Browser, and Db lets tests
    ''' insert rows and read what the page wrote.
    ''' </summary>
    Private ReadOnly site As Site

    Public Sub New(site As Site)
        Me.site = site
    End Sub

    ''' <summary>
    ''' Gives a fresh patient number on each call, T plus ten hex digits of a new GUID, so rows
    ''' other tests leave in the shared database never show on this test's page.
    ''' </summary>
    Private Shared Function NewPatient() As String
        Return "T" & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>
    ''' Takes names and values alternately, so it needs an even count; a repeated name keeps its
    ''' last value.
    ''' </summary>
    Private Shared Function Typed(ParamArray pairs() As String) As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)
        For i As Integer = 0 To pairs.Length - 1 Step 2
            fields(pairs(i)) = pairs(i + 1)
        Next
        Return fields
    End Function

    ''' <summary>
    ''' Fills the drug entry row. An unticked external box is set to Nothing, which makes Post drop
    ''' the field, just as a browser leaves out an unchecked box.
    ''' </summary>
    Private Shared Function Generic(name As String, code As String, Optional brand As String = "", Optional itemCode As String = "", Optional remarks As String = "", Optional external As Boolean = False) As Dictionary(Of String, String)
        Dim fields As Dictionary(Of String, String) = Typed("txtGeneric", name, "hidFooterGenericCode", code, "txtBrand", brand, "hidFootItemCode", itemCode, "txtFooterRemarks", remarks)
        fields("chkExtMed") = If(external, "on", Nothing)
        Return fields
    End Function

    ''' <summary>
    ''' Writes allergies straight into the table without going through the page. Row i gets SlNo
    ''' i+1, so the page lists rows in the order passed, and each Nothing goes in as DBNull.
    ''' </summary>
    Private Sub Record(patientNo As String, ParamArray rows()() As String)
        For i As Integer = 0 To rows.Length - 1
            site.Db.Query("INSERT INTO Allergies (PatientNo, SlNo, GenericName, GenericCode, ItemCode, MedicineItem, ExtMedGenericCode, ExtMedicineCode, AllergyType, OtherAllergy, Remarks) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)",
                          {patientNo, i + 1}.Concat(rows(i).Select(Function(v) If(v Is Nothing, DBNull.Value, CObj(v)))).ToArray())
        Next
    End Sub

    ''' <summary>
    ''' Each array follows the columns Record writes after PatientNo and SlNo: generic name, generic
    ''' code, item code, brand, the two external codes, type, other details and remarks.
    ''' </summary>
    Private Shared ReadOnly Paracetamol As String() = {"Paracetamol", "G001", "B001", "Crocin 500", "", "", Nothing, Nothing, "rash"}
    Private Shared ReadOnly ExternalAspirin As String() = {"Aspirin", "", "", "Disprin 325", "G004", "B006", Nothing, Nothing, ""}
    Private Shared ReadOnly Peanut As String() = {Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "F", "PEANUT", "swelling"}
    ''' <summary>
    ''' A row with no type and NKA details shows as the ticked box rather than as a listed row.
    ''' </summary>
    Private Shared ReadOnly Nka As String() = {Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "NKA", Nothing}

    <Fact>
    Public Sub SignIn_SendsAVisitorWithoutAUserThereAndBackToThePage()
        Dim visitor As New Browser
        ' The client has followed the redirect, so the answer's request address is the sign-in
        ' page, and its body holds the user code form.
        Dim answer As HttpResponseMessage = visitor.Client.GetAsync(Site.Url("/EMR/Allergies.aspx?PT_No=T1&DoCode=D1&VisitNo=V1&OPIP=IP")).Result
        Assert.Equal("/Login.aspx", answer.RequestMessage.RequestUri.AbsolutePath)
        Assert.Contains("name=""UserCode""", answer.Content.ReadAsStringAsync().Result)

        ' Posting to that same path and query keeps ReturnUrl, so once the user is stored the
        ' sign-in handler redirects to the allergy page.
        Dim page As String = visitor.Post(answer.RequestMessage.RequestUri.PathAndQuery, Typed("UserCode", "U77"))
        Assert.Contains("rptAllergy", page)
    End Sub

    <Fact>
    Public Sub Open_ListsRecordedAllergiesOrTicksNoKnownAllergies()
        Dim patient As String = NewPatient()
        Record(patient, Paracetamol, ExternalAspirin, Peanut)
        Dim page As AllergyPage = site.SignIn().Open(patient)
        Assert.Equal({"Paracetamol|Crocin 500|rash", "Aspirin E|Disprin 325|"}, page.Drugs())
        Assert.Equal({"Food Allergies|PEANUT|swelling"}, page.Others())
        ' While allergies are listed, the No Known Allergies box can be neither ticked nor used.
        Assert.Contains("disabled=", page.Tag("chkNKA"))
        Assert.DoesNotContain("checked=", page.Tag("chkNKA"))

        Dim nkaPatient As String = NewPatient()
        Record(nkaPatient, Nka)
        page = site.SignIn().Open(nkaPatient)
        Assert.Contains("checked=", page.Tag("chkNKA"))
        Assert.DoesNotContain("disabled=", page.Tag("chkNKA"))
        ' A recorded NKA disables every entry field of both repeaters, and the NKA row is listed
        ' in neither repeater.
        Assert.All({"txtGeneric", "txtBrand", "txtFooterRemarks", "chkExtMed", "txtOtherAllergy", "txtFooterOtherRemarks", "dpAllergyType"}, Sub(id) Assert.Contains("disabled=", page.Tag(id)))
        Assert.Empty(page.Drugs())
        Assert.Empty(page.Others())
    End Sub

    <Fact>
    Public Sub Open_FollowsTheSettingsAndTheQueryString()
        ' INSERT OR REPLACE keeps this setup from failing when a DEXT row already exists.
        site.Db.Query("INSERT OR REPLACE INTO DoctorSettings (DoctorCode, ExternalMedicineDefault) VALUES ('DEXT', 1)")
        Dim browser As Browser = site.SignIn()
        ' With the DEXT doctor and these flags, the page ticks the external box for a new drug row
        ' and shows the Save & Continue caption and the None Known label. The plain Open further
        ' down shows the defaults.
        Dim page As AllergyPage = browser.Open(NewPatient(), "&DoCode=DEXT&VisitNo=V1&OPIP=IP&AutoNext=Y&CallFrom=CE")
        Assert.Contains("checked=", page.Tag("chkExtMed"))
        Assert.Contains("value=""Save &amp; Continue[Alt+S]""", page.Tag("btSave"))
        Assert.Matches(">\s*None Known</label>", page.Html)
        Assert.Contains("tdheadRemarks", page.Html)

        page = browser.Open(NewPatient())
        Assert.DoesNotContain("checked=", page.Tag("chkExtMed"))
        Assert.Contains("value=""Save[Alt+S]""", page.Tag("btSave"))
        Assert.Matches(">\s*No Known Allergies</label>", page.Html)
        ' The hospital setting is shared by every test on the site, so Finally turns it back on
        ' even when an assertion fails.
        Try
            site.Db.Query("UPDATE HospitalSettings SET ShowRemarksinAllergy = 0")
            page = browser.Open(NewPatient())
            Assert.DoesNotContain("tdheadRemarks", page.Html)
            Assert.DoesNotContain("tdotherheadRemarks", page.Html)
            Assert.DoesNotContain("txtFooterRemarks""", page.Html)
        Finally
            site.Db.Query("UPDATE HospitalSettings SET ShowRemarksinAllergy = 1")
        End Try
    End Sub

    <Fact>
    Public Sub Open_DisablesEveryInputOfALockedOutpatientVisitOnly()
        Dim patient As String = NewPatient()
        site.Db.Query("INSERT INTO OpConsultation (VisitNo, PatientNo, DoctorCode, VisitDate, Locked) VALUES ('V5', @p0, 'D1', '2026-12-01', 1)", patient)
        ' Matched as exact text, spacing included: this is the script a locked outpatient visit
        ' adds to disable every input.
        Const DisableAll As String = "$('input, select,  textarea').attr('disabled','disabled');"
        Dim browser As Browser = site.SignIn()
        Assert.Contains(DisableAll, browser.Open(patient, "&DoCode=D1&VisitNo=V5&OPIP=OP").Html)
        ' The same locked visit opened as in-patient, then a visit with no consultation row:
        ' neither page is disabled.
        Assert.DoesNotContain(DisableAll, browser.Open(patient, "&DoCode=D1&VisitNo=V5&OPIP=IP").Html)
        Assert.DoesNotContain(DisableAll, browser.Open(patient, "&DoCode=D1&VisitNo=V6&OPIP=OP").Html)
    End Sub

    <Fact>
    Public Sub AddDrug_ListsItOrSaysWhyNot()
        Dim page As AllergyPage = site.SignIn().Open(NewPatient())
        page.Add("rptAllergy", Generic("", ""))
        ' An empty generic name is refused with a warning, and nothing is listed.
        Assert.Contains("ShowError('Warning','Enter Generic Name')", page.Html)
        Assert.Empty(page.Drugs())

        page.Add("rptAllergy", Generic("Paracetamol", "G001", "Crocin 500", "B001", "rash"))
        Assert.Equal({"Paracetamol|Crocin 500|rash"}, page.Drugs())
        ' Adding the same generic and brand again, with the remarks left aside, counts as a
        ' duplicate.
        page.Add("rptAllergy", Generic("Paracetamol", "G001", "Crocin 500", "B001"))
        Assert.Contains("ShowError('Warning','Item already added')", page.Html)

        page.Add("rptAllergy", Generic("Aspirin", "G004", "Disprin 325", "B006", external:=True))
        Assert.Equal({"Paracetamol|Crocin 500|rash", "Aspirin E|Disprin 325|"}, page.Drugs())
        page.Add("rptAllergy", Generic("Aspirin", "G004", "Disprin 325", "B006", external:=True))
        Assert.Contains("ShowError('Warning','Item already added')", page.Html)
        Assert.Equal(2, page.Drugs().Count)
    End Sub

    <Fact>
    Public Sub RemoveDrug_TakesOnlyThatRow()
        Dim patient As String = NewPatient()
        Record(patient, Paracetamol, ExternalAspirin)
        Dim page As AllergyPage = site.SignIn().Open(patient)
        ' Presses the first row's remove button; the index passed to Post picks the index-th
        ' imgRemove name in the markup.
        page.Post(New Dictionary(Of String, String), "imgRemove", "rptAllergy", 0)
        Assert.Equal({"Aspirin E|Disprin 325|"}, page.Drugs())
    End Sub

    <Fact>
    Public Sub AddOther_ListsEachKindOnceAndNeedsDetails()
        Dim page As AllergyPage = site.SignIn().Open(NewPatient())
        page.Add("rptOtherAllergy", Typed("dpAllergyType", "F", "txtOtherAllergy", ""))
        Assert.Contains("ShowError('Warning','Enter Allergy Details')", page.Html)

        For Each kind As String In {"F", "S", "P", "E", "O"}
            page.Add("rptOtherAllergy", Typed("dpAllergyType", kind, "txtOtherAllergy", "Item " & kind, "txtFooterOtherRemarks", "note " & kind))
        Next
        ' A second P entry is not listed again, so the list keeps one row per kind, in the order
        ' added.
        page.Add("rptOtherAllergy", Typed("dpAllergyType", "P", "txtOtherAllergy", "Item P"))
        Assert.Equal({"Food Allergies|Item F|note F", "Seasonal Allergies|Item S|note S", "Pet Allergies|Item P|note P", "Enviormental Allergies|Item E|note E", "Other Allergies |Item O|note O"}, page.Others())
    End Sub

    <Fact>
    Public Sub RemoveOther_TakesOnlyThatRow()
        Dim patient As String = NewPatient()
        Record(patient, Peanut, {Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "P", "CAT", ""})
        Dim page As AllergyPage = site.SignIn().Open(patient)
        page.Post(New Dictionary(Of String, String), "imgOARemove", "rptOtherAllergy", 0)
        Assert.Equal({"Pet Allergies|CAT|"}, page.Others())
    End Sub

    <Fact>
    Public Sub NoKnownAllergies_ClearsAndDisablesEntryThenEnablesItAgain()
        Dim page As AllergyPage = site.SignIn().Open(NewPatient())
        page.Add("rptAllergy", Generic("Paracetamol", "G001"))
        page.Add("rptOtherAllergy", Typed("txtOtherAllergy", "Milk"))

        ' Ticking the box posts back through __EVENTTARGET, as the box's auto postback would; the
        ' page then empties both lists and disables the entry rows.
        page.Post(Typed("chkNKA", "on", "__EVENTTARGET", "chkNKA"))
        Assert.Empty(page.Drugs())
        Assert.Empty(page.Others())
        Assert.All({"txtGeneric", "txtBrand", "chkExtMed", "txtFooterRemarks", "txtOtherAllergy", "dpAllergyType"}, Sub(id) Assert.Contains("disabled=", page.Tag(id)))

        ' The value Nothing removes chkNKA from the post, which is how an unticked box arrives.
        page.Post(Typed("chkNKA", Nothing, "__EVENTTARGET", "chkNKA"))
        Assert.All({"txtGeneric", "txtBrand", "chkExtMed", "txtFooterRemarks", "txtOtherAllergy", "dpAllergyType"}, Sub(id) Assert.DoesNotContain("disabled=", page.Tag(id)))
    End Sub

    <Fact>
    Public Sub Save_RecordsExactlyThePageRows()
        Dim patient As String = NewPatient()
        Record(patient, Peanut)
        Dim page As AllergyPage = site.SignIn("U42").Open(patient)
        page.Add("rptAllergy", Generic("Paracetamol", "G001", "Crocin 500", "B001", "O'Neil saw it"))
        page.Add("rptAllergy", Generic("Aspirin", "G004", external:=True))
        ' Removes the recorded peanut row before saving, so the save must also delete it from the
        ' table.
        page.Post(New Dictionary(Of String, String), "imgOARemove", "rptOtherAllergy", 0)
        ' The Pollen entry is only typed, never added; Save takes it in along with the listed
        ' rows.
        page.Save(Typed("dpAllergyType", "S", "txtOtherAllergy", "Pollen"))
        Assert.Contains("ShowError('Info','Data Saved')", page.Html)
        ' The saved page also clicks the allergy refresh button of the parent window.
        Assert.Contains("window.parent.$('#btnRefreshAllergy').click();", page.Html)

        Dim reloaded As AllergyPage = site.SignIn().Open(patient)
        ' Exactly the page rows come back: the removed peanut is gone, and the external aspirin
        ' has no brand.
        Assert.Equal({"Paracetamol|Crocin 500|O'Neil saw it", "Aspirin E||"}, reloaded.Drugs())
        Assert.Equal({"Seasonal Allergies|Pollen|"}, reloaded.Others())
        ' DISTINCT leaves a single value, so every saved row carries the signed-in user U42.
        Assert.Equal("U42", site.Db.Value("SELECT DISTINCT UserCode FROM Allergies WHERE PatientNo = @p0", patient))
    End Sub

    <Fact>
    Public Sub Save_NoKnownAllergiesIsShownTickedAfterAReload()
        Dim patient As String = NewPatient()
        Dim page As AllergyPage = site.SignIn().Open(patient)
        page.Post(Typed("chkNKA", "on", "__EVENTTARGET", "chkNKA")).Save()
        Assert.Contains("ShowError('Info','Data Saved')", page.Html)

        Dim reloaded As AllergyPage = site.SignIn().Open(patient)
        Assert.Contains("checked=", reloaded.Tag("chkNKA"))
        ' After the reload, the saved NKA row ticks the box and disables entry again.
        Assert.Contains("disabled=", reloaded.Tag("txtGeneric"))
    End Sub

    <Fact>
    Public Sub Save_DoesNotSaveWhenTheTypedEntryIsADuplicateEvenAfterAnEarlierAutoAdd()
        Dim page As AllergyPage = site.SignIn().Open(NewPatient())
        page.Add("rptAllergy", Generic("Paracetamol", "G001"))
        ' Milk is only typed; the save takes it in and succeeds.
        page.Save(Typed("txtOtherAllergy", "Milk"))
        Assert.Contains("ShowError('Info','Data Saved')", page.Html)

        ' Paracetamol is already listed, so a typed copy makes Save stop with the duplicate
        ' warning instead of saving.
        page.Save(Typed("txtGeneric", "Paracetamol", "hidFooterGenericCode", "G001"))
        Assert.Contains("ShowError('Warning','Item already added')", page.Html)
        Assert.DoesNotContain("Data Saved", page.Html)
    End Sub

    <Fact>
    Public Sub Save_AsksForDataWhenNothingIsListedAndNothingRemoved()
        Dim patient As String = NewPatient()
        ' With nothing listed and nothing removed, Save asks for data and writes no row.
        Dim page As AllergyPage = site.SignIn().Open(patient).Save()
        Assert.Contains("ShowError('Warning','Please add allergy data')", page.Html)
        Assert.Equal(0L, site.Db.Value("SELECT COUNT(*) FROM Allergies WHERE PatientNo = @p0", patient))
    End Sub

    <Fact>
    Public Sub Save_RefusesADischargedAdmission()
        Dim patient As String = NewPatient()
        site.Db.Query("INSERT INTO IPDischarge (IPNo, Status) VALUES (@p0, 'D')", patient & "IP")
        Dim page As AllergyPage = site.SignIn().Open(patient, "&DoCode=D1&VisitNo=V1&OPIP=IP&IPNo=" & patient & "IP")
        page.Save(Typed("txtOtherAllergy", "Milk"))
        Assert.Contains("ShowError('Warning','Patient Already Discharged')", page.Html)
        ' Besides the warning, the Save button is disabled and no allergy row is written.
        Assert.Contains("disabled=", page.Tag("btSave"))
        Assert.Equal(0L, site.Db.Value("SELECT COUNT(*) FROM Allergies WHERE PatientNo = @p0", patient))
    End Sub

    <Fact>
    Public Sub Save_CreatesTheOutpatientConsultationFromTheVisitDate()
        Dim patient As String = NewPatient()
        Dim browser As Browser = site.SignIn("U9")
        ' VisitDate is read day first, as the stored date(VisitDate) checked below shows; AutoNext
        ' and SinglePage make the saved page call NextPage() and CloseWindow().
        Dim page As AllergyPage = browser.Open(patient, "&DoCode=D1&VisitNo=V1&OPIP=OP&VisitDate=05/12/2026&AutoNext=Y&SinglePage=Y")
        page.Save(Typed("txtOtherAllergy", "Milk"))
        Assert.Contains("ShowError('Info','Data Saved')", page.Html)
        Assert.Contains("NextPage()", page.Html)
        Assert.Contains("CloseWindow();", page.Html)
        Assert.Equal("2026-12-05|U9", String.Join("|", site.Db.Query("SELECT date(VisitDate), UserCode FROM OpConsultation WHERE PatientNo = @p0 AND VisitNo = 'V1'", patient).Rows(0).ItemArray))

        ' With EntryFrom=CD the save creates no consultation for the visit.
        browser.Open(patient, "&DoCode=D1&VisitNo=V2&OPIP=OP&VisitDate=05/12/2026&EntryFrom=CD").Save(Typed("txtOtherAllergy", "Egg"))
        Assert.Equal(0L, site.Db.Value("SELECT COUNT(*) FROM OpConsultation WHERE PatientNo = @p0 AND VisitNo = 'V2'", patient))
    End Sub

    <Fact>
    Public Sub Save_WithABadVisitDateWritesTheAllergiesThenLogsAndReportsTheFailure()
        Dim patient As String = NewPatient()
        ' A year-first VisitDate does not fit the date format the page expects.
        Dim page As AllergyPage = site.SignIn().Open(patient, "&DoCode=D1&VisitNo=V1&OPIP=OP&VisitDate=2026-12-05")
        page.Save(Typed("txtOtherAllergy", "Milk"))
        Assert.Contains("ShowError('Error','Failed to Save Allergy.')", page.Html)
        ' The allergies are written before the date fails; upper() keeps this check independent of
        ' the case the page stores.
        Assert.Equal("MILK", site.Db.Value("SELECT upper(OtherAllergy) FROM Allergies WHERE PatientNo = @p0", patient))
        ' The log is ErrorLog.txt in the data directory, the folder of the site's database file,
        ' and it names the message and the page's path.
        Assert.Contains("Invalid Visit Date Exception Path : /EMR/Allergies.aspx?PT_No=" & patient, File.ReadAllText(Path.Combine(Path.GetDirectoryName(site.Db.Path), "ErrorLog.txt")))
    End Sub

    <Fact>
    Public Sub LookUp_OffersMatchingGenericsThenTheBrandsOfTheChosenOne()
        Dim browser As Browser = site.SignIn()
        Assert.Equal("[{""code"":""G001"",""name"":""Paracetamol""}]", browser.Get("/EMR/DrugLookup.ashx?term=cetam"))
        ' With a generic and an empty term, all of that generic's brands come back, ordered by
        ' name.
        Assert.Equal("[{""code"":""B002"",""name"":""Calpol 650""},{""code"":""B001"",""name"":""Crocin 500""}]", browser.Get("/EMR/DrugLookup.ashx?term=&generic=G001"))
        Assert.Equal("[{""code"":""B001"",""name"":""Crocin 500""}]", browser.Get("/EMR/DrugLookup.ashx?term=cro&generic=G001"))
        ' A brand is offered only under its own generic, so the same term under G002 finds
        ' nothing.
        Assert.Equal("[]", browser.Get("/EMR/DrugLookup.ashx?term=cro&generic=G002"))
        Assert.Equal("[]", browser.Get("/EMR/DrugLookup.ashx?term=zzz"))
    End Sub
End Class
