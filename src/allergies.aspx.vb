Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class EMR_Allergies
    Inherits Page
    Public strAutoNext As String

#Region "Pageload"
    ''' <summary>
    ''' Runs on every request. The AutoNext flag and the Save button caption are refreshed on each
    ''' load. Settings, the session check and the repeater fill happen only on the first load. On a
    ''' postback the method only marks hdnChanged, so any later handler works on the rows the
    ''' repeaters rebuilt from view state.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Len of a missing request value is 0, so an absent AutoNext parameter falls through to
        ' "N" and the button keeps the plain caption.
        If Len(Request("AutoNext")) > 0 Then
            ViewState("strAutoNext") = Request("AutoNext")
        Else
            ViewState("strAutoNext") = "N"
        End If
        ' ViewState returns Object, so this is a late-bound comparison against the string just
        ' stored. Save reads the same key to decide whether to call NextPage.
        If ViewState("strAutoNext") = "Y" Then
            btSave.Text = "Save & Continue[Alt+S]"
        Else
            btSave.Text = "Save[Alt+S]"
        End If
        If Not IsPostBack Then
            Dim obj As New GenFunction
            Dim ds As New DoctorSettingsDto
            Dim dobj As New SettingsBLL
            ' The session check runs before any settings or allergy data is read for the doctor
            ' and patient in the request.
            obj.CheckSession()
            ' The doctor's settings are read once per page visit. Only ExternalMedicineDefault is
            ' kept from them.
            ds = dobj.GetDoctorSettings(Request("DoCode"))

            If Request("CallFrom") = "CE" Then lblAllergyTip.InnerText = "None Known"

            ' The default is kept in ViewState so the Add/Remove handlers and FillAllergyRpt can
            ' reset the footer checkbox on later postbacks without fetching the settings again.
            ViewState("ExternalMedicineDefault") = ds.ExternalMedicineDefault

            ' The edit lock is checked only when OPIP is not "IP". For "IP" requests the inputs
            ' stay enabled whatever DisableControls would decide.
            If Request("OPIP") <> "IP" Then DisableControls()
            FillAllergyRpt()
        Else
            ' A postback sets hdnChanged to "1". Only a successful Save sets it back to "0", so
            ' the field reports unsaved edits after any round trip.
            hdnChanged.Value = "1"
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Loads the patient's stored allergies into both repeaters and sets chkNKA from them. It then
    ''' prepares the drug footer for entry. It returns True on success. On any exception it logs the
    ''' error, shows a client error and returns False.
    ''' </summary>
    Private Function FillAllergyRpt() As Boolean
        Try
            Dim DT As New DataTable
            Dim extMed As New DataTable
            Dim otherDt As New DataTable
            Dim dlt As New AllergiesBLL
            Dim dto As New AllergiesDto
            Dim popobj As New OpConsultDto
            Dim popbl As New OpConsultBLL

            popobj.DoctorCode = Request("DoCode")
            popobj.VisitSlNo = Request("VisitNo")
            popobj.PatientNo = Request("pt_no")

            '''''''''''''''''''' Generic/Medicine Item'''''''''''''''''''''''''''''
            DT = dlt.RetrieveAsDt(Request("PT_No"), 50, "D")
            ' FillDt and chkNKA_CheckedChanged build tables with the same nine column names as
            ' this source. The repeater sees the same shape whichever table is bound.
            rptAllergy.DataSource = DT
            rptAllergy.DataBind()

            '''''''''''''''''''''Other Allergies'''''''''''''''''''''''''''''''''
            otherDt = dlt.RetrieveAsDt(Request("PT_No"), 50, "X")
            rptOtherAllergy.DataSource = otherDt
            rptOtherAllergy.DataBind()

            ' chkNKA can be ticked only while both lists are empty. For example, 0 drug rows and 2
            ' other rows leave it disabled.
            If DT.Rows.Count > 0 Or otherDt.Rows.Count > 0 Then
                chkNKA.Enabled = False
            Else
                chkNKA.Enabled = True

            End If

            extMed = dlt.RetrieveAsDt(Request("PT_No"), 50, "")
            ' Only the first row of the untyped read is inspected. It counts as an NKA record when
            ' ALLERGYTYPE is null and OtherAllergy is "NKA". In that case chkNKA is ticked and
            ' every footer entry control in both repeaters is disabled.
            If extMed.Rows.Count > 0 AndAlso IsDBNull(extMed.Rows(0)("ALLERGYTYPE")) AndAlso extMed.Rows(0)("OtherAllergy") = "NKA" Then
                chkNKA.Checked = True
                ' Controls(Count - 1).Controls(0) reaches the repeater's last item, which this
                ' page treats as the footer holding the entry inputs. FindControl then looks up a
                ' footer control by ID. The same path is used throughout the page and requires the
                ' footer template to be the repeater's last child.
                CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtGeneric"), HtmlInputText).Disabled = True
                CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("chkExtMed"), HtmlInputCheckBox).Disabled = True

                CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtBrand"), HtmlInputText).Disabled = True
                CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("imgAdd"), ImageButton).Enabled = False
                CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtFooterRemarks"), HtmlInputText).Disabled = True
                CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("txtOtherAllergy"), HtmlInputText).Disabled = True
                CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("dpAllergyType"), DropDownList).Enabled = False
                CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("imgAdd"), ImageButton).Enabled = False
                CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("txtFooterOtherRemarks"), HtmlInputText).Disabled = True
            Else
                chkNKA.Checked = False
            End If


            ' Focus goes to the footer generic box unless the request's CallFrom is "CE". That
            ' same value also changes the tip text in Page_Load.
            If Request("CallFrom") <> "CE" Then
                CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtGeneric"), HtmlInputText).Focus()
            End If


            '----------------------------set External Medicine Default--------

            popobj = popbl.GetOpConsultation(popobj.VisitSlNo, popobj.PatientNo, popobj.DoctorCode, "N")
            ' The footer is recreated by DataBind, so its checkbox default has to be applied after
            ' the binds above. Setting it earlier would be lost.
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("chkExtMed"), HtmlInputCheckBox).Checked = CType(ViewState("ExternalMedicineDefault"), Boolean)


            Return True
        Catch ex As Exception
            Dim obj As New GenFunction
            ' Errors are logged with the method name and raw URL, then reported to the user
            ' through RunScript. They are not rethrown, so Page_Load carries on.
            obj.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to Fill Allergy.');")

            Return False
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Handles Remove on a bound row and Add from the footer. Both rebuild the drug table from the
    ''' current rows with FillDt and rebind it. ViewState("Added") is cleared on entry and set to
    ''' "Y" only when a row is really appended. btSave_Click relies on that flag after calling this
    ''' handler itself.
    ''' </summary>
    Protected Sub rptAllergy_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptAllergy.ItemCommand
        Dim DT1 As New DataTable
        Dim strExMed, strExGencode, strExMedCode As String
        Dim strGCd As New HtmlInputHidden
        Dim strItemCd As New HtmlInputHidden
        Dim strGenericCd As String
        Dim lblRemarks As New Label
        Dim medname, genname As String
        Dim Genobj As GenFunction
        Dim lblGcd As HtmlInputHidden
        Dim lblItemCode As HtmlInputHidden
        Dim strItemCode As String


        Try
            ' The flag is cleared first so a warning or exception path leaves it empty. That stops
            ' btSave_Click from saving after a rejected entry.
            ViewState("Added") = ""
            If e.CommandName = "Remove" Then
                ' Remove reads the clicked row's hidden codes and passes its command argument as
                ' the id. FillDt then drops the row matching those keys and renumbers the rest.
                strGenericCd = CType(e.Item.FindControl("hidGenericCode"), HtmlInputHidden).Value
                strExGencode = CType(e.Item.FindControl("hidExGenCode"), HtmlInputHidden).Value
                strExMedCode = CType(e.Item.FindControl("hidExmedCode"), HtmlInputHidden).Value
                lblRemarks.Text = CType(e.Item.FindControl("lblRemarks"), Label).Text
                rptAllergy.DataSource = FillDt(e.CommandArgument, strGenericCd, strExGencode, strExMedCode)
                rptAllergy.DataBind()
                CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtGeneric"), HtmlInputText).Focus()
                ' RunScript registers a client script that clicks the footer generic box once the
                ' response loads.
                RunScript("$('#rptAllergy_txtGeneric').click();")
                CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("chkExtMed"), HtmlInputCheckBox).Checked = CType(ViewState("ExternalMedicineDefault"), Boolean)
                ' The Removed flag lets btSave_Click reach Save even when this removal leaves both
                ' lists empty. Without it, deleting the last entry could not be saved.
                ViewState("Removed") = "Y"
            ElseIf e.CommandName = "Add" Then
                ' The footer's hidden item and generic codes are read twice. strItemCode and
                ' strGenericCd feed FillDt's id and generic keys. The strItemCd and strGCd holders
                ' become the external-medicine codes for the new row.
                strItemCode = CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("hidFootItemCode"), HtmlInputHidden).Value
                strGenericCd = CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("hidFooterGenericCode"), HtmlInputHidden).Value

                strItemCd.Value = CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("hidFootItemCode"), HtmlInputHidden).Value
                strGCd.Value = CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("hidFooterGenericCode"), HtmlInputHidden).Value
                lblRemarks.Text = CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtFooterRemarks"), HtmlInputText).Value

                ' An empty hidden generic code blocks the add with a warning. Added stays empty,
                ' so a Save click that triggered this add will not save.
                If CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("hidFooterGenericCode"), HtmlInputHidden).Value = "" Then
                    CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtGeneric"), HtmlInputText).Focus()
                    RunScript("ShowError('Warning','Enter Generic Name'); $('#rptAllergy_txtGeneric').focus().click();")
                    Return
                End If

                ' FillDt doubles as a duplicate test here. Any existing row matching the footer's
                ' codes is left out, so the result is shorter than the repeater. Example: with 3
                ' rows where one has command argument "123" and generic "G1", adding item "123"
                ' with generic "G1" returns 2 rows.
                DT1 = FillDt(strItemCode, strGenericCd, strGCd.Value, strItemCd.Value, lblRemarks.Text)
                ' Equal counts mean no existing row matched, so the entry is new. A shorter table
                ' falls to the "Item already added" branch.
                If DT1.Rows.Count = rptAllergy.Items.Count Then

                    genname = CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtGeneric"), HtmlInputText).Value.Trim
                    medname = CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtBrand"), HtmlInputText).Value.Trim
                    strGenericCd = CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("hidFooterGenericCode"), HtmlInputHidden).Value
                    lblRemarks.Text = CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtFooterRemarks"), HtmlInputText).Value

                    ' For an external medicine there is a second duplicate check: any existing row
                    ' whose ExGenCode equals the footer generic code. A non-external entry has
                    ' both external codes blanked before the row is added.
                    If CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("chkExtMed"), HtmlInputCheckBox).Checked Then
                        strExMed = "Y"
                        If DT1.Select("ExGenCode='" & strGCd.Value & "'").Count <> 0 Then
                            RunScript("ShowError('Warning','Item already added'); $('#rptAllergy_txtGeneric').focus().click();")
                            Return
                        End If

                    Else
                        strExMed = "N"
                        strItemCd.Value = "" : strGCd.Value = ""
                    End If

                    ' The values follow FillDt's column order: SL, GenericName, MedicineItem,
                    ' GenericCode, ItemCode, ExternalMedicine, ExGenCode, ExtMedCode, Remarks.
                    DT1.Rows.Add(rptAllergy.Items.Count, genname, medname, strGenericCd, strItemCode, strExMed, strGCd.Value, strItemCd.Value, lblRemarks.Text)

                    If strItemCode.Length > 0 Or strGenericCd.Length > 0 Then
                        rptAllergy.DataSource = DT1
                        rptAllergy.DataBind()
                    End If

                    ' Rebinding has recreated the footer. Its hidden codes and remarks are cleared
                    ' on the new controls so the next add starts empty.
                    lblItemCode = CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("hidFootItemCode"), HtmlInputHidden)
                    lblItemCode.Value = String.Empty
                    lblGcd = CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("hidFooterGenericCode"), HtmlInputHidden)
                    lblGcd.Value = String.Empty
                    CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtFooterRemarks"), HtmlInputText).Value = String.Empty

                    ' Setting this to "Y" signals a successful add, and btSave_Click checks it
                    ' before calling Save.
                    ViewState("Added") = "Y"
                    CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("chkExtMed"), HtmlInputCheckBox).Checked = CType(ViewState("ExternalMedicineDefault"), Boolean)
                    CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtGeneric"), HtmlInputText).Focus()
                    RunScript("$('#rptAllergy_txtGeneric').click();")
                Else
                    ' The duplicate path returns before SetDatatable, leaving Added empty and the
                    ' repeater as it was.
                    RunScript("ShowError('Warning','Item already added');")
                    Return
                End If

            End If

            ' Reached only after a Remove or a successful Add. Every early Return above skips this
            ' client call.
            RunScript("SetDatatable('tblallergy');")
        Catch ex As Exception
            Genobj = New GenFunction
            Genobj.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to Add/Remove Allergy.');")
        End Try
    End Sub

    ''' <summary>
    ''' The same add/remove flow as the drug repeater, but for rptOtherAllergy through
    ''' FillOtherAllergy. Success is signalled through ViewState("Add") rather than "Added", and
    ''' btSave_Click checks both.
    ''' </summary>
    Protected Sub rptOtherAllergy_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptOtherAllergy.ItemCommand
        Dim DT As New DataTable
        Dim lblAlgType As Label
        Dim strOtherAllergy As String
        Dim lblOtherRemarks As New Label
        Dim strAllergytype, strallergycode As String
        Dim genUtil As GenFunction
        Try
            ViewState("Add") = ""
            If e.CommandName = "Remove" Then
                lblAlgType = CType(e.Item.FindControl("lblOtherAllergy"), Label)
                lblOtherRemarks = CType(e.Item.FindControl("lblOtherRemarks"), Label)
                ' The row's command argument and upper-cased allergy text are the removal keys.
                ' The remarks argument is passed but FillOtherAllergy does not compare it.
                rptOtherAllergy.DataSource = FillOtherAllergy(e.CommandArgument, lblAlgType.Text.Trim.ToUpper, lblOtherRemarks.Text.ToUpper)
                rptOtherAllergy.DataBind()
                CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("dpAllergyType"), DropDownList).Focus()
                ViewState("Removed") = "Y"
            ElseIf e.CommandName = "Add" Then
                ' The selected value becomes the stored type code and the item text the displayed
                ' type. Both come from the footer dropdown.
                strallergycode = CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("dpAllergyType"), DropDownList).SelectedValue
                strAllergytype = CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("dpAllergyType"), DropDownList).SelectedItem.Text
                strOtherAllergy = CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("txtOtherAllergy"), HtmlInputText).Value.Trim()
                lblOtherRemarks.Text = CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("txtFooterOtherRemarks"), HtmlInputText).Value.Trim()
                ' Empty allergy text blocks the add with a warning and leaves Add empty.
                If strOtherAllergy.Trim = "" Then
                    RunScript("ShowError('Warning','Enter Allergy Details'); $('#rptOtherAllergy_txtOtherAllergy').focus();")
                    CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("txtOtherAllergy"), HtmlInputText).Focus()
                    Return
                End If
                ' The same shape of duplicate test as the drug list. Example: an existing row with
                ' command argument "3" and text "DUST" is dropped when adding code "3" with
                ' "dust", giving 0 rows against 1 item. The handler then returns with no warning
                ' and Add empty.
                DT = FillOtherAllergy(strallergycode, strOtherAllergy.Trim.ToUpper, lblOtherRemarks.Text)

                If DT.Rows.Count = rptOtherAllergy.Items.Count Then
                    ' The columns are ALGYTYPE, OtherAllergy, ALLERGYTYPE and Remarks. The text is
                    ' stored as typed; it is upper-cased only for the comparison above.
                    DT.Rows.Add(strAllergytype, strOtherAllergy, strallergycode, lblOtherRemarks.Text)
                    rptOtherAllergy.DataSource = DT
                    rptOtherAllergy.DataBind()
                    ' After rebinding, the new footer's dropdown is reset to its first entry.
                    CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("dpAllergyType"), DropDownList).SelectedIndex = 0
                    CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("dpAllergyType"), DropDownList).Focus()
                    ViewState("Add") = "Y"
                End If

            End If
        Catch ex As Exception
            genUtil = New GenFunction
            genUtil.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to Add/Remove Other Allergy.');")
        End Try
    End Sub

    ''' <summary>
    ''' Copies every current rptOtherAllergy row into a new four-column table, except rows that
    ''' match the id and allergy text. It serves both removal and duplicate detection. On an
    ''' exception it logs, shows an error and returns Nothing.
    ''' </summary>
    Private Function FillOtherAllergy(ByVal id As String, ByVal OtherAllery As String, Optional ByVal OtherRemarks As String = "") As DataTable
        Dim dt As New DataTable
        Dim lblAlgType As Label
        Dim hdnALLERGYTYPECode As HtmlInputHidden
        Dim lblOtherAllergy As Label
        Dim imgOaRemove As ImageButton
        Dim Otherlabel As New Label
        dt.Columns.Add("ALGYTYPE")
        dt.Columns.Add("OtherAllergy")
        dt.Columns.Add("ALLERGYTYPE")
        dt.Columns.Add("Remarks")

        Dim genUtil As GenFunction
        Dim i As Integer
        Try
            For i = 0 To rptOtherAllergy.Items.Count - 1
                lblAlgType = CType(rptOtherAllergy.Items(i).FindControl("lblAlgType"), Label)
                lblOtherAllergy = CType(rptOtherAllergy.Items(i).FindControl("lblOtherAllergy"), Label)
                imgOaRemove = CType(rptOtherAllergy.Items(i).FindControl("imgOARemove"), ImageButton)
                hdnALLERGYTYPECode = CType(rptOtherAllergy.Items(i).FindControl("hidALLERGYTYPECode"), HtmlInputHidden)
                Otherlabel = CType(rptOtherAllergy.Items(i).FindControl("lblOtherRemarks"), Label)

                ' A row is kept if either key differs. It is dropped only when both its command
                ' argument equals id and its trimmed, upper-cased text equals OtherAllery.
                If imgOaRemove.CommandArgument <> id Or lblOtherAllergy.Text.Trim.ToUpper <> OtherAllery.Trim.ToUpper Then
                    dt.Rows.Add(lblAlgType.Text, lblOtherAllergy.Text, hdnALLERGYTYPECode.Value, Otherlabel.Text)
                End If
            Next
            Return dt
        Catch ex As Exception
            genUtil = New GenFunction
            genUtil.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to Add/Remove Other Allergy.');")

            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the drug table from the bound rows, numbering SL from 1 and leaving out rows
    ''' matching the given keys. Removal uses it to delete a row. The Add branch uses the shorter
    ''' result as proof of a duplicate. The optional external codes default to "".
    ''' </summary>
    Private Function FillDt(ByVal id As String, ByVal genericCode As String, Optional ByVal ExGenCode As String = "", Optional ByVal ExMedCode As String = "", Optional ByVal Remarks As String = "") As DataTable
        Dim dt As New DataTable
        Dim lblSl, lblBName, lblGName As Label
        Dim lblRemarks As Label

        Dim imgRemove As ImageButton
        Dim strGCd As HtmlInputHidden
        Dim strExtMed As HtmlInputHidden
        Dim strExGenCd As HtmlInputHidden
        Dim strExMedCd As HtmlInputHidden
        Dim sl As Integer = 1
        Dim genUtil As GenFunction
        Dim i As Integer
        dt.Columns.Add("SL")
        dt.Columns.Add("GenericName")
        dt.Columns.Add("MedicineItem")
        dt.Columns.Add("GenericCode")
        dt.Columns.Add("ItemCode")
        dt.Columns.Add("ExternalMedicine")
        dt.Columns.Add("ExGenCode")
        dt.Columns.Add("ExtMedCode")
        dt.Columns.Add("Remarks")

        Try
            For i = 0 To rptAllergy.Items.Count - 1
                lblSl = CType(rptAllergy.Items(i).FindControl("lblSl"), Label)
                lblGName = CType(rptAllergy.Items(i).FindControl("lblGName"), Label)
                lblBName = CType(rptAllergy.Items(i).FindControl("lblBName"), Label)
                imgRemove = CType(rptAllergy.Items(i).FindControl("imgRemove"), ImageButton)
                strGCd = CType(rptAllergy.Items(i).FindControl("hidGenericCode"), HtmlInputHidden)
                strExtMed = CType(rptAllergy.Items(i).FindControl("hidExternalMedicine"), HtmlInputHidden)
                strExGenCd = CType(rptAllergy.Items(i).FindControl("hidExGenCode"), HtmlInputHidden)
                strExMedCd = CType(rptAllergy.Items(i).FindControl("hidExmedCode"), HtmlInputHidden)
                lblRemarks = CType(rptAllergy.Items(i).FindControl("lblRemarks"), Label)

                ' External rows, whose hidExternalMedicine is "Y", are matched only on their
                ' external codes. A row is dropped when both ExGenCode and ExMedCode equal the
                ' arguments.
                If strExtMed.Value = "Y" Then
                    If strExGenCd.Value <> ExGenCode Or strExMedCd.Value <> ExMedCode Then
                        dt.Rows.Add(sl, lblGName.Text, lblBName.Text, strGCd.Value, imgRemove.CommandArgument, strExtMed.Value, strExGenCd.Value, strExMedCd.Value, lblRemarks.Text)
                        sl += 1
                    End If
                Else
                    ' A non-external row with a non-empty command argument other than id is kept.
                    ' The exception is an argument of ".", which Save writes when the item code is
                    ' empty; such a row is matched by generic code alone.
                    If imgRemove.CommandArgument <> "" AndAlso imgRemove.CommandArgument <> id Then
                        If imgRemove.CommandArgument.Trim = "." AndAlso strGCd.Value = genericCode Then
                            'Allready Skip
                        Else
                            dt.Rows.Add(sl, lblGName.Text, lblBName.Text, strGCd.Value, imgRemove.CommandArgument, strExtMed.Value, strExGenCd.Value, strExMedCd.Value, lblRemarks.Text)
                            sl += 1
                        End If

                    Else
                        ' If the command argument is empty or equals id, the generic code decides.
                        ' Example with id "I7" and genericCode "G2": a row "I7"/"G2" is dropped,
                        ' "I7"/"G5" kept, and ""/"G2" dropped.
                        If strGCd.Value <> genericCode Then
                            dt.Rows.Add(sl, lblGName.Text, lblBName.Text, strGCd.Value, imgRemove.CommandArgument, strExtMed.Value, strExGenCd.Value, strExMedCd.Value, lblRemarks.Text)
                            sl += 1
                        End If
                    End If
                End If
            Next
            Return dt
        Catch ex As Exception
            genUtil = New GenFunction
            genUtil.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to Add/Remove Allergy.');")
            Return Nothing

        End Try
    End Function


    ''' <summary>
    ''' Refuses to save for a discharged IPNo. Otherwise it first runs the Add handlers for any text
    ''' still in the footers, as if their add buttons had been clicked, other allergies before
    ''' drugs. It then checks that there is something to save and calls Save.
    ''' </summary>
    Protected Sub btSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btSave.Click
        Dim ipd As New IPDischargeBLL
        Dim strStatus As String = ipd.CheckDischarge(Request("IPNo"))
        ' A non-empty status from CheckDischarge stops the save and disables the button before any
        ' repeater is touched.
        If strStatus <> "" Then
            RunScript("ShowError('Warning','Patient Already Discharged');")
            btSave.Enabled = False
            Exit Sub
        End If
        Dim blDobuttonCommand As Boolean = False
        If CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("txtOtherAllergy"), HtmlInputText).Value <> "" Then

            Dim iOAbtnCmd As ImageButton = CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("imgAdd"), ImageButton)
            Dim cmdArgsOA As New CommandEventArgs(iOAbtnCmd.CommandName, iOAbtnCmd.CommandArgument)
            ' The event args are built from the footer item and its imgAdd button. The handler's
            ' Add branch runs only if imgAdd's CommandName is "Add".
            Dim eOA As New RepeaterCommandEventArgs(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1), iOAbtnCmd, cmdArgsOA)
            rptOtherAllergy_ItemCommand(iOAbtnCmd, eOA)
            blDobuttonCommand = True
        End If

        If CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtGeneric"), HtmlInputText).Value <> "" Then

            Dim iAbtnCmd As ImageButton = CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("imgAdd"), ImageButton)
            Dim cmdArgs As New CommandEventArgs(iAbtnCmd.CommandName, iAbtnCmd.CommandArgument)
            Dim eArgs As New RepeaterCommandEventArgs(rptAllergy.Controls(rptAllergy.Controls.Count - 1), iAbtnCmd, cmdArgs)
            rptAllergy_ItemCommand(iAbtnCmd, eArgs)
            blDobuttonCommand = True
        End If
        ' Saving is refused when NKA is unticked, both lists are empty and no row was removed
        ' since the last save.
        If chkNKA.Checked = False AndAlso rptAllergy.Items.Count = 0 AndAlso rptOtherAllergy.Items.Count = 0 AndAlso ViewState("Removed") <> "Y" Then
            RunScript("ShowError('Warning','Please add allergy data');")
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtGeneric"), HtmlInputText).Focus()
            Return
        Else
            ' When a pending entry was submitted, Save runs only if an add handler set its flag.
            ' Both flags stay in ViewState until cleared here or at the start of their handler, so
            ' either one being "Y" lets the save go ahead.
            If blDobuttonCommand = True Then
                If ViewState("Added") = "Y" Or ViewState("Add") = "Y" Then Save() : ViewState("Added") = "" : ViewState("Add") = ""
            Else
                Save()
            End If
            ' Removed is cleared whether or not Save ran.
            ViewState("Removed") = ""

            If Request("SinglePage") = "Y" Then RunScript("CloseWindow();")
        End If

    End Sub

    ''' <summary>
    ''' Builds one AllergiesDto list and hands it to AllergiesBLL.Save in a single call. With NKA
    ''' ticked the list holds one NKA record, otherwise one record per drug row, and in both cases
    ''' one per other-allergy row. After a successful save, eligible OP visits get a consultation
    ''' record if none exists.
    ''' </summary>
    Private Function Save() As Boolean
        Try
            Dim dlt As New AllergiesBLL
            Dim dtoList As New Generic.List(Of AllergiesDto)
            Dim popobj As New OpConsultDto
            Dim popbl As New OpConsultBLL
            Dim genUtil As GenFunction
            popobj.DoctorCode = Request("DoCode")
            popobj.VisitSlNo = Request("VisitNo")
            popobj.PatientNo = Request("pt_no")
            popobj.UserCode = Session("UserCode")

            Dim lblRemarks As New Label
            Dim lblOtherRemarks As New Label

            ' With NKA ticked the drug rows are not read. chkNKA_CheckedChanged has already
            ' emptied both repeaters, and the other-allergy loop below still runs.
            If chkNKA.Checked Then
                Dim dto As New AllergiesDto
                dto.EditDate = Date.Today
                dto.AllergyType = ""
                dto.OtherAllergy = "NKA"
                dto.UserCode = Session("UserCode")
                dto.PatientNo = Request.QueryString("PT_NO")
                dtoList.Add(dto)
            Else

                '''''''''' Generic/ MedicineItem''''''''''''''''''''''''''''
                Dim lblGName As Label
                Dim lblBName As Label
                Dim imgRemove As ImageButton
                Dim strGCd As HtmlInputHidden
                Dim strExtMed As HtmlInputHidden
                Dim i As Integer
                For i = 0 To rptAllergy.Items.Count - 1
                    Dim dto As New AllergiesDto
                    lblGName = CType(rptAllergy.Items(i).FindControl("lblGName"), Label)
                    lblBName = CType(rptAllergy.Items(i).FindControl("lblBName"), Label)
                    imgRemove = CType(rptAllergy.Items(i).FindControl("imgRemove"), ImageButton)
                    strGCd = CType(rptAllergy.Items(i).FindControl("hidGenericCode"), HtmlInputHidden)
                    strExtMed = CType(rptAllergy.Items(i).FindControl("hidExternalMedicine"), HtmlInputHidden)
                    lblRemarks = CType(rptAllergy.Items(i).FindControl("lblRemarks"), Label)


                    dto.EditDate = Date.Today
                    dto.GenericName = lblGName.Text
                    ' An external row stores only its external codes and blanks the item and
                    ' generic codes. Other rows do the reverse.
                    If strExtMed.Value = "Y" Then
                        dto.ExtMedicineCode = CType(rptAllergy.Items(i).FindControl("hidExmedCode"), HtmlInputHidden).Value
                        dto.ExtMedGenericCode = CType(rptAllergy.Items(i).FindControl("hidExGenCode"), HtmlInputHidden).Value
                        dto.ItemCode = ""
                        dto.GenericCode = ""
                    Else
                        ' An empty command argument is stored as ".". FillDt recognises that value
                        ' and matches such rows by generic code.
                        If imgRemove.CommandArgument = "" Then dto.ItemCode = "." Else dto.ItemCode = imgRemove.CommandArgument
                        dto.GenericCode = strGCd.Value
                        dto.ExtMedicineCode = ""
                        dto.ExtMedGenericCode = ""
                    End If
                    ' Single quotes in MedicineItem and Remarks are doubled before they reach the
                    ' BLL. GenericName is passed as shown.
                    dto.MedicineItem = lblBName.Text.Trim.Replace("'", "''")
                    dto.PatientNo = Request.QueryString("PT_NO")
                    dto.UserCode = Session("UserCode")

                    dto.Remarks = lblRemarks.Text.Trim.Replace("'", "''")
                    dtoList.Add(dto)
                Next
            End If
            ''''''''''''''Other Allergies''''''''''''''''''''''''''''''''''
            Dim hdnOtheraa As HtmlInputHidden
            Dim lblOtherAllergies As Label
            Dim j As Integer
            For j = 0 To rptOtherAllergy.Items.Count - 1
                Dim dto As New AllergiesDto
                lblOtherAllergies = CType(rptOtherAllergy.Items(j).FindControl("lblOtherAllergy"), Label)
                hdnOtheraa = CType(rptOtherAllergy.Items(j).FindControl("hidALLERGYTYPECode"), HtmlInputHidden)
                lblOtherRemarks = CType(rptOtherAllergy.Items(j).FindControl("lblOtherRemarks"), Label)
                dto.EditDate = Date.Today
                dto.AllergyType = hdnOtheraa.Value
                dto.OtherAllergy = lblOtherAllergies.Text.Trim.Replace("'", "''")
                dto.PatientNo = Request.QueryString("PT_NO")
                dto.UserCode = Session("UserCode")
                dto.Remarks = lblOtherRemarks.Text.Trim.Replace("'", "''")
                dtoList.Add(dto)
            Next

            ' The patient number for the save comes from the PT_NO query value. Doctor and visit
            ' come from DoCode and VisitNo.
            If dlt.Save(Request.QueryString("PT_NO"), dtoList, Request("DoCode"), Request("VisitNo")) = True Then

                popobj.DoctorCode = Request("DoCode")
                popobj.VisitSlNo = Request("VisitNo")
                popobj.PatientNo = Request("pt_no")
                popobj.UserCode = Session("UserCode")

                ' The consultation step applies only to OP requests whose EntryFrom is neither
                ' "CD" nor "CA".
                If Request("OPIP") = "OP" And Request("EntryFrom") <> "CD" And Request("EntryFrom") <> "CA" Then

                    popobj = popbl.GetOpConsultation(popobj.VisitSlNo, popobj.PatientNo, popobj.DoctorCode)
                    ' An OpnKey of 0 means no consultation exists, so one is created. VisitDate
                    ' must parse in dd/MM/yyyy form. Otherwise the thrown exception lands in the
                    ' Catch and reports a failed save, after the allergies were already stored.
                    If popobj.OpnKey = 0 Then
                        Dim dttime As Date
                        genUtil = New GenFunction
                        If genUtil.ConvertToDate(Request("VisitDate"), dttime, "dd/MM/yyyy") = False Then
                            Throw New Exception("Invalid Visit Date")
                        End If
                        popobj.DoctorCode = Request("DoCode")
                        popobj.VisitSlNo = Request("VisitNo")
                        popobj.VisitDate = dttime
                        popobj.PatientNo = Request("pt_no")
                        popobj.UserCode = Session("UserCode")

                        popbl.Save(popobj)
                    End If
                End If
                ' Clicks btnRefreshAllergy in the parent window, then shows the saved message.
                RunScript("window.parent.$('#btnRefreshAllergy').click();")
                RunScript("ShowError('Info','Data Saved');")
                If ViewState("strAutoNext") = "Y" Then RunScript("NextPage()")

                ' Resets the unsaved-changes marker that Page_Load set on the postback.
                hdnChanged.Value = "0"
                Return True
            Else
                RunScript("ShowError('Error','Failed to Save Allergy.');")
                Return False
            End If

        Catch ex As Exception
            Dim obj As New GenFunction
            obj.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex)
            RunScript("ShowError('Error','Failed to Save Allergy.');")

            Return False
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Asks OpConsultBLL whether the visit can still be edited. If not, it registers a script that
    ''' disables every input, select and textarea once the document is ready. Failures are only
    ''' logged.
    ''' </summary>
    Private Sub DisableControls()
        Try
            Dim bl As New OpConsultBLL
            'When the visit can no longer be edited
            If bl.IsEditable(Request("VisitNo"), Request("pt_no"), Request("DoCode")) = False Then
                RunScript("$(document).ready(function() {    $('input, select,  textarea').attr('disabled','disabled'); });") 'Disable All input Fields
            End If
        Catch ex As Exception
            Dim obj As New GenFunction
            obj.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub


    Private Sub RunScript(ByVal Script As String)
        ' RegisterClientScriptBlock keeps one script per type and key. The key joins the time to
        ' the second with a random number so that several calls in one request each register their
        ' script.
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub

    ''' <summary>
    ''' Both branches rebind both repeaters to empty tables with the usual columns, so any rows in
    ''' view are dropped from the page. Ticking disables and clears the footer entry controls.
    ''' Unticking re-enables them and clears the footer codes and text, so a later Save finds no
    ''' pending drug entry.
    ''' </summary>
    Protected Sub chkNKA_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkNKA.CheckedChanged
        If chkNKA.Checked = True Then
            '------------------------------------------------------

            Dim dt As New DataTable
            dt.Columns.Add("SL")
            dt.Columns.Add("GenericName")
            dt.Columns.Add("MedicineItem")
            dt.Columns.Add("GenericCode")
            dt.Columns.Add("ItemCode")
            dt.Columns.Add("ExternalMedicine")
            dt.Columns.Add("ExGenCode")
            dt.Columns.Add("ExtMedCode")
            dt.Columns.Add("Remarks")
            rptAllergy.DataSource = dt
            rptAllergy.DataBind()
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("chkExtMed"), HtmlInputCheckBox).Disabled = True
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtGeneric"), HtmlInputText).Value = ""
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtGeneric"), HtmlInputText).Disabled = True
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtBrand"), HtmlInputText).Value = ""
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtBrand"), HtmlInputText).Disabled = True
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("ImgAdd"), ImageButton).Enabled = False
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("hidFooterExGenCode"), HtmlInputHidden).Value = ""
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("hidFooterExMedCode"), HtmlInputHidden).Value = ""
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("hidFooterGenericCode"), HtmlInputHidden).Value = ""
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("hidFootItemCode"), HtmlInputHidden).Value = ""
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtFooterRemarks"), HtmlInputText).Value = ""
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtFooterRemarks"), HtmlInputText).Disabled = True

            '--------------------------------------------------------------------

            Dim otherdt As New DataTable

            otherdt.Columns.Add("ALGYTYPE")
            otherdt.Columns.Add("OtherAllergy")
            otherdt.Columns.Add("ALLERGYTYPE")
            otherdt.Columns.Add("Remarks")
            rptOtherAllergy.DataSource = otherdt
            rptOtherAllergy.DataBind()

            CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("txtOtherAllergy"), HtmlInputText).Disabled = True
            CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("dpAllergyType"), DropDownList).Enabled = False
            CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("imgAdd"), ImageButton).Enabled = False
            CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("txtFooterOtherRemarks"), HtmlInputText).Disabled = True

        Else
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("chkExtMed"), HtmlInputCheckBox).Disabled = False
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtGeneric"), HtmlInputText).Value = ""
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtGeneric"), HtmlInputText).Disabled = False
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtBrand"), HtmlInputText).Value = ""
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtBrand"), HtmlInputText).Disabled = False
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("ImgAdd"), ImageButton).Enabled = True
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("hidFooterExGenCode"), HtmlInputHidden).Value = ""
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("hidFooterExMedCode"), HtmlInputHidden).Value = ""
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("hidFooterGenericCode"), HtmlInputHidden).Value = ""
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("hidFootItemCode"), HtmlInputHidden).Value = ""
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtFooterRemarks"), HtmlInputText).Value = ""
            CType(rptAllergy.Controls(rptAllergy.Controls.Count - 1).Controls(0).FindControl("txtFooterRemarks"), HtmlInputText).Disabled = False

            '--------------------------------------------------------------------
            Dim otherdt As New DataTable

            otherdt.Columns.Add("ALGYTYPE")
            otherdt.Columns.Add("OtherAllergy")
            otherdt.Columns.Add("ALLERGYTYPE")
            otherdt.Columns.Add("Remarks")
            rptOtherAllergy.DataSource = otherdt
            rptOtherAllergy.DataBind()

            CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("txtOtherAllergy"), HtmlInputText).Disabled = False
            CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("dpAllergyType"), DropDownList).Enabled = True
            CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("imgAdd"), ImageButton).Enabled = True
            CType(rptOtherAllergy.Controls(rptOtherAllergy.Controls.Count - 1).Controls(0).FindControl("txtFooterOtherRemarks"), HtmlInputText).Disabled = False

        End If
    End Sub
    ''' <summary>
    ''' Runs for every item the repeater raises, including the header and footer, and reads the
    ''' hospital settings each time. ShowRemarksinAllergy shows or hides the remarks cell of that
    ''' item type. Each item type uses its own cell ID.
    ''' </summary>
    Protected Sub rptAllergy_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptAllergy.ItemDataBound

        Dim Hds As New HospitalSettingsDto
        Dim DtoHdsBLL As New SettingsBLL
        Hds = DtoHdsBLL.GetHospitalSettings()

        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            If Hds.ShowRemarksinAllergy = True Then
                CType(e.Item.FindControl("tdRemarks"), HtmlTableCell).Visible = True
            Else
                CType(e.Item.FindControl("tdRemarks"), HtmlTableCell).Visible = False
            End If

        End If
        If e.Item.ItemType = ListItemType.Header Then
            If Hds.ShowRemarksinAllergy = True Then
                CType(e.Item.FindControl("tdheadRemarks"), HtmlTableCell).Visible = True
            Else
                CType(e.Item.FindControl("tdheadRemarks"), HtmlTableCell).Visible = False
            End If

        End If
        If e.Item.ItemType = ListItemType.Footer Then
            If Hds.ShowRemarksinAllergy = True Then
                CType(e.Item.FindControl("tdFooterRemarks"), HtmlTableCell).Visible = True
            Else
                CType(e.Item.FindControl("tdFooterRemarks"), HtmlTableCell).Visible = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' The same per-item remarks visibility for rptOtherAllergy, using its own cell IDs. Settings
    ''' are read once per item raised.
    ''' </summary>
    Protected Sub rptOtherAllergy_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptOtherAllergy.ItemDataBound

        Dim Hds As New HospitalSettingsDto
        Dim DtoHdsBLL As New SettingsBLL
        Hds = DtoHdsBLL.GetHospitalSettings()

        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            If Hds.ShowRemarksinAllergy = True Then
                CType(e.Item.FindControl("tdotherRemarks"), HtmlTableCell).Visible = True
            Else
                CType(e.Item.FindControl("tdotherRemarks"), HtmlTableCell).Visible = False
            End If

        End If
        If e.Item.ItemType = ListItemType.Header Then
            If Hds.ShowRemarksinAllergy = True Then
                CType(e.Item.FindControl("tdotherheadRemarks"), HtmlTableCell).Visible = True
            Else
                CType(e.Item.FindControl("tdotherheadRemarks"), HtmlTableCell).Visible = False
            End If

        End If
        If e.Item.ItemType = ListItemType.Footer Then
            If Hds.ShowRemarksinAllergy = True Then
                CType(e.Item.FindControl("tdotherFooterRemarks"), HtmlTableCell).Visible = True
            Else
                CType(e.Item.FindControl("tdotherFooterRemarks"), HtmlTableCell).Visible = False
            End If

        End If

    End Sub
End Class
