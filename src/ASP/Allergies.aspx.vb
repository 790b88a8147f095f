Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace ASP
    ''' <summary>
    ''' Builds and renders the allergies entry page: a form holding a script manager, two update
    ''' panels and a Save button, laid out between slices of one shared string resource. The first
    ''' panel holds a no-known-allergies checkbox and a repeater of medicine allergies; the second
    ''' holds a repeater of other allergy types with a type drop-down in its footer. Each repeater
    ''' has a header, an item template whose controls fill themselves from the bound row during data
    ''' binding, and a footer row of inputs ending in an Add button. FrameworkInitialize points the
    ''' page at the string resource before building the control tree, and RenderPage then writes the
    ''' surrounding markup and request values around the form. The first instance constructed fills
    ''' the shared resource and dependency fields, and every later instance reuses them.
    ''' </summary>
    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class emr_allergies_aspx
        Inherits Global.EMR_Allergies
        Implements System.Web.SessionState.IRequiresSessionState

        ''' <summary>
        ''' Shared by every instance of the page. The first constructor to run sets it to True,
        ''' after which the resource and dependency fields below are reused rather than read again.
        ''' </summary>
        Private Shared initialized As Boolean
        ''' <summary>
        ''' Holds the string resource read by the first instance. FrameworkInitialize hands it to
        ''' each instance, so the resource-based literals and RenderPage can cut markup out of it by
        ''' offset and length.
        ''' </summary>
        Private Shared stringResource As Object
        ''' <summary>
        ''' Wrapped form of the page's two file dependencies. It is built once in the constructor
        ''' and added again on every request in FrameworkInitialize.
        ''' </summary>
        Private Shared fileDependencies As Object

        ''' <summary>
        ''' Sets the virtual path on every instance. The string resource and the dependency list are
        ''' built only while the shared flag is still False, so all later instances reuse the values
        ''' from the first one.
        ''' </summary>
        <DebuggerNonUserCode()>
        Public Sub New()
            Me.AppRelativeVirtualPath = "~/EMR/Allergies.aspx"
            If Not initialized Then
                stringResource = Me.ReadStringResource()
                ' The upper bound of 1 gives two slots, 0 and 1, which are filled with the markup
                ' file and its code-behind.
                Dim dependencies(1) As String
                dependencies(0) = "~/EMR/Allergies.aspx"
                dependencies(1) = "~/EMR/Allergies.aspx.vb"
                ' Both the markup and the code-behind are listed, so a change to either file
                ' counts as a change to a dependency of the page.
                fileDependencies = GetWrappedFileDependencies(dependencies)
                ' Set last, so the flag turns True only after both shared fields already hold
                ' their values.
                initialized = True
            End If
            ' Runs for every instance, outside the one-time block, so each request gets this
            ' script timeout no matter which instance built the shared data. The server measures
            ' ScriptTimeout in seconds.
            Server.ScriptTimeout = 30000000
        End Sub

        ''' <summary>
        ''' Returning False stops the page from hooking up Page_Load-style handlers by method name.
        ''' Any page event handler therefore has to be attached explicitly.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Creates the page's ScriptManager. UpdatePanels need a ScriptManager earlier in the
        ''' control tree, and BuildAllergiesForm adds this one to the form before either panel.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildScriptManager1() As ScriptManager
            Dim manager As New ScriptManager()
            ' Kept in the page field so page code can reach the manager by the name
            ' ScriptManager1.
            ScriptManager1 = manager
            manager.ID = "ScriptManager1"
            Return manager
        End Function

        ''' <summary>
        ''' Hidden input at the top of the medicine panel. It is stored in the hdnChanged field, so
        ''' page code can read or set its posted value.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildHdnChanged() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hdnChanged = hidden
            hidden.TemplateControl = Me
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "hdnChanged"
            Return hidden
        End Function

        ''' <summary>
        ''' Checkbox with AutoPostBack turned on, so ticking or clearing it posts back at once. It
        ''' sits inside UpdPanel, whose child controls act as triggers by default, so that postback
        ''' is an asynchronous partial one.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildChkNKA() As CheckBox
            Dim check As New CheckBox()
            chkNKA = check
            check.TemplateControl = Me
            check.ApplyStyleSheetSkin(Me)
            check.ID = "chkNKA"
            check.ToolTip = "No Known Allergies"
            check.AutoPostBack = True
            Return check
        End Function

        ''' <summary>
        ''' Plain HTML label element whose for attribute names chkNKA. Clicking the text toggles the
        ''' checkbox as long as the checkbox renders with that client id.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildLblAllergyTip() As HtmlGenericControl
            Dim label As New HtmlGenericControl("label")
            lblAllergyTip = label
            label.TemplateControl = Me
            CType(label, IAttributeAccessor).SetAttribute("title", "No Known Allergies")
            label.ID = "lblAllergyTip"
            CType(label, IAttributeAccessor).SetAttribute("for", "chkNKA")
            Dim parser As IParserAccessor = label
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                No Known Allergies"))
            Return label
        End Function

        ''' <summary>
        ''' Header cell for the medicine remarks column. Its 25% width matches the tdRemarks cell in
        ''' each item row and the tdFooterRemarks cell in the footer.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildAllergyRemarksHeaderCell() As HtmlTableCell
            Dim cell As New HtmlTableCell("th")
            cell.TemplateControl = Me
            CType(cell, IAttributeAccessor).SetAttribute("style", "width:25%;white-space:normal !important")
            cell.ID = "tdheadRemarks"
            Dim parser As IParserAccessor = cell
            parser.AddParsedSubObject(New LiteralControl("Remarks"))
            Return cell
        End Function

        ''' <summary>
        ''' Runs once, when the repeater creates its header. The markup around the remarks cell
        ''' comes from the string resource. The first slice starts at offset 0 with length 799. The
        ''' second starts at 799, exactly where the first ends, and runs 325 more, ending at 1124.
        ''' The next slice anywhere, in BuildOtherAllergyHeaderTemplate, starts at 1124.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Sub BuildAllergyHeaderTemplate(container As Control)
            Dim parser As IParserAccessor = container
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(0, 799, True))
            Dim remarksCell As HtmlTableCell = BuildAllergyRemarksHeaderCell()
            parser.AddParsedSubObject(remarksCell)
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(799, 325, True))
        End Sub

        ''' <summary>
        ''' Opens each item row. The literal holds two fixed strings with one data-bound string
        ''' between them, so it renders the opening tr and first td, then the flag text, then
        ''' whitespace. The row's closing tags come from the last literal in
        ''' BuildAllergyItemTemplate.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildExternalMedicineFlag() As DataBoundLiteralControl
            Dim literal As New DataBoundLiteralControl(2, 1)
            literal.TemplateControl = Me
            literal.SetStaticString(0, vbCrLf & "                                    <tr>" & vbCrLf & "                                        <td style=""width:5% !important;white-space:normal !important"">" & vbCrLf & "                                            ")
            literal.SetStaticString(1, vbCrLf & "                                            ")
            AddHandler literal.DataBinding, AddressOf DataBindExternalMedicineFlag
            Return literal
        End Function

        ''' <summary>
        ''' Picks the flag by comparing the row's ExternalMedicine value with "Y". For "Y" the slot
        ''' gets a bold red E span; any other value, for example "N", gives an empty string and a
        ''' blank cell. IIf evaluates both branches before choosing, which does no harm here because
        ''' both are constant strings.
        ''' </summary>
        Public Sub DataBindExternalMedicineFlag(sender As Object, e As EventArgs)
            Dim literal As DataBoundLiteralControl = CType(sender, DataBoundLiteralControl)
            ' For a control inside an item template, BindingContainer is the RepeaterItem, and its
            ' DataItem is the row being bound. The cast throws for any other container, so these
            ' handlers only work on controls placed in an item template.
            Dim container As RepeaterItem = CType(literal.BindingContainer, RepeaterItem)
            literal.SetDataBoundString(0, Convert.ToString(IIf(container.DataItem("ExternalMedicine") = "Y", "<span style='color:red;text-align:right;font-weight:bold;'> E </span>", ""), CultureInfo.CurrentCulture))
        End Sub

        ''' <summary>
        ''' Hidden copy of the row's ExternalMedicine value, so the flag shown as the red E also
        ''' travels with the form on postback.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildHidExternalMedicine() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "hidExternalMedicine"
            AddHandler hidden.DataBinding, AddressOf DataBindHidExternalMedicine
            Return hidden
        End Function

        ''' <summary>
        ''' Convert.ToString turns a null or DBNull column value into an empty string. A row with no
        ''' value therefore gets an empty hidden field rather than an error. Every binder below
        ''' follows the same pattern.
        ''' </summary>
        Public Sub DataBindHidExternalMedicine(sender As Object, e As EventArgs)
            Dim hidden As HtmlInputHidden = CType(sender, HtmlInputHidden)
            Dim container As RepeaterItem = CType(hidden.BindingContainer, RepeaterItem)
            hidden.Value = Convert.ToString(container.DataItem("ExternalMedicine"), CultureInfo.CurrentCulture)
        End Sub

        ''' <summary>
        ''' Hidden field for the row's external medicine code, posted back with that row.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildHidExmedCode() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "hidExmedCode"
            AddHandler hidden.DataBinding, AddressOf DataBindHidExmedCode
            Return hidden
        End Function

        ''' <summary>
        ''' The column read is ExtMedCode, while the control is hidExmedCode and the footer's
        ''' counterpart is hidFooterExMedCode. The bound data must supply a column named ExtMedCode.
        ''' </summary>
        Public Sub DataBindHidExmedCode(sender As Object, e As EventArgs)
            Dim hidden As HtmlInputHidden = CType(sender, HtmlInputHidden)
            Dim container As RepeaterItem = CType(hidden.BindingContainer, RepeaterItem)
            hidden.Value = Convert.ToString(container.DataItem("ExtMedCode"), CultureInfo.CurrentCulture)
        End Sub

        ''' <summary>
        ''' Hidden field for the row's external generic code, kept in the first cell with the other
        ''' two hidden fields.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildHidExGenCode() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "hidExGenCode"
            AddHandler hidden.DataBinding, AddressOf DataBindHidExGenCode
            Return hidden
        End Function

        Public Sub DataBindHidExGenCode(sender As Object, e As EventArgs)
            Dim hidden As HtmlInputHidden = CType(sender, HtmlInputHidden)
            Dim container As RepeaterItem = CType(hidden.BindingContainer, RepeaterItem)
            hidden.Value = Convert.ToString(container.DataItem("ExGenCode"), CultureInfo.CurrentCulture)
        End Sub

        ''' <summary>
        ''' Label showing the row's generic name. It fills the second cell of the row.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildLblGName() As Label
            Dim label As New Label()
            label.TemplateControl = Me
            label.ApplyStyleSheetSkin(Me)
            label.ID = "lblGName"
            AddHandler label.DataBinding, AddressOf DataBindLblGName
            Return label
        End Function

        ''' <summary>
        ''' An empty or null GenericName leaves the cell blank, because of the Convert.ToString
        ''' handling described above.
        ''' </summary>
        Public Sub DataBindLblGName(sender As Object, e As EventArgs)
            Dim label As Label = CType(sender, Label)
            Dim container As RepeaterItem = CType(label.BindingContainer, RepeaterItem)
            label.Text = Convert.ToString(container.DataItem("GenericName"), CultureInfo.CurrentCulture)
        End Sub

        ''' <summary>
        ''' Label showing the brand. It is bound to the MedicineItem column, not a column named
        ''' after the brand.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildLblBName() As Label
            Dim label As New Label()
            label.TemplateControl = Me
            label.ApplyStyleSheetSkin(Me)
            label.ID = "lblBName"
            AddHandler label.DataBinding, AddressOf DataBindLblBName
            Return label
        End Function

        Public Sub DataBindLblBName(sender As Object, e As EventArgs)
            Dim label As Label = CType(sender, Label)
            Dim container As RepeaterItem = CType(label.BindingContainer, RepeaterItem)
            label.Text = Convert.ToString(container.DataItem("MedicineItem"), CultureInfo.CurrentCulture)
        End Sub

        ''' <summary>
        ''' Hidden GenericCode field placed in the brand cell, next to lblBName rather than next to
        ''' the generic name label.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildHidGenericCode() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            hidden.ID = "hidGenericCode"
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            AddHandler hidden.DataBinding, AddressOf DataBindHidGenericCode
            Return hidden
        End Function

        Public Sub DataBindHidGenericCode(sender As Object, e As EventArgs)
            Dim hidden As HtmlInputHidden = CType(sender, HtmlInputHidden)
            Dim container As RepeaterItem = CType(hidden.BindingContainer, RepeaterItem)
            hidden.Value = Convert.ToString(container.DataItem("GenericCode"), CultureInfo.CurrentCulture)
        End Sub

        ''' <summary>
        ''' Label for the row's remarks. BuildRemarksCell wraps it in the tdRemarks cell.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildLblRemarks() As Label
            Dim label As New Label()
            label.ApplyStyleSheetSkin(Me)
            label.ID = "lblRemarks"
            AddHandler label.DataBinding, AddressOf DataBindLblRemarks
            Return label
        End Function

        Public Sub DataBindLblRemarks(sender As Object, e As EventArgs)
            Dim label As Label = CType(sender, Label)
            Dim container As RepeaterItem = CType(label.BindingContainer, RepeaterItem)
            label.Text = Convert.ToString(container.DataItem("remarks"), CultureInfo.CurrentCulture)
        End Sub

        ''' <summary>
        ''' Remarks cell for each row. word-break lets long remarks wrap inside the 25% column
        ''' instead of widening the table.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildRemarksCell() As HtmlTableCell
            Dim cell As New HtmlTableCell("td")
            cell.TemplateControl = Me
            CType(cell, IAttributeAccessor).SetAttribute("style", "width:25%;white-space:normal !important;word-break: break-word;")
            cell.ID = "tdRemarks"
            Dim parser As IParserAccessor = cell
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                            "))
            Dim remarks As Label = BuildLblRemarks()
            parser.AddParsedSubObject(remarks)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "                                        "))
            Return cell
        End Function

        ''' <summary>
        ''' Remove button for each row. A click raises the repeater's ItemCommand with CommandName
        ''' "Remove" and the row's ItemCode as CommandArgument, so the handler can tell which
        ''' medicine row was clicked.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildImgRemove() As ImageButton
            Dim button As New ImageButton()
            button.TemplateControl = Me
            button.ApplyStyleSheetSkin(Me)
            button.ID = "imgRemove"
            button.BorderStyle = BorderStyle.None
            button.CssClass = "NewButton"
            CType(button, IAttributeAccessor).SetAttribute("Style", "padding: 0px;margin-top:1px;margin-left:1px;width: 18px;")
            button.CommandName = "Remove"
            CType(button, IAttributeAccessor).SetAttribute("src", "../Img/boxclose.png")
            AddHandler button.DataBinding, AddressOf DataBindImgRemove
            Return button
        End Function

        ''' <summary>
        ''' For example, a row whose ItemCode is 1234 gives a button whose click carries "1234". A
        ''' null ItemCode gives an empty argument.
        ''' </summary>
        Public Sub DataBindImgRemove(sender As Object, e As EventArgs)
            Dim button As ImageButton = CType(sender, ImageButton)
            Dim container As RepeaterItem = CType(button.BindingContainer, RepeaterItem)
            button.CommandArgument = Convert.ToString(container.DataItem("ItemCode"), CultureInfo.CurrentCulture)
        End Sub

        ''' <summary>
        ''' Runs once per bound row and builds five cells in order. They are the flag cell with
        ''' three hidden fields (5%), the generic name (30%), the brand plus the hidden generic code
        ''' (30%), the remarks (25%) and the remove button (5%), 95% in total. The tr opens in the
        ''' flag literal's first fixed string and closes in the last literal here, so every control
        ''' has to stay between the two.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Sub BuildAllergyItemTemplate(container As Control)
            Dim externalFlag As DataBoundLiteralControl = BuildExternalMedicineFlag()
            Dim parser As IParserAccessor = container
            parser.AddParsedSubObject(externalFlag)
            Dim externalMedicine As HtmlInputHidden = BuildHidExternalMedicine()
            parser.AddParsedSubObject(externalMedicine)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                            "))
            Dim exmedCode As HtmlInputHidden = BuildHidExmedCode()
            parser.AddParsedSubObject(exmedCode)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                            "))
            Dim exGenCode As HtmlInputHidden = BuildHidExGenCode()
            parser.AddParsedSubObject(exGenCode)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        </td>" & vbCrLf & "                                        " & vbCrLf & "                                        <td style=""width:30% !important;white-space:normal !important"">" & vbCrLf & "                                            "))
            Dim genericName As Label = BuildLblGName()
            parser.AddParsedSubObject(genericName)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        </td>" & vbCrLf & "                                        <td style=""width:30%;white-space:normal !important"">" & vbCrLf & "                                            "))
            Dim brandName As Label = BuildLblBName()
            parser.AddParsedSubObject(brandName)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                            "))
            Dim genericCode As HtmlInputHidden = BuildHidGenericCode()
            parser.AddParsedSubObject(genericCode)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        </td>" & vbCrLf & "                                        "))
            Dim remarksCell As HtmlTableCell = BuildRemarksCell()
            parser.AddParsedSubObject(remarksCell)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        <td style=""width:5%;white-space:normal !important"">" & vbCrLf & "                                            "))
            Dim removeButton As ImageButton = BuildImgRemove()
            parser.AddParsedSubObject(removeButton)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        </td>" & vbCrLf & "                                    </tr>" & vbCrLf & "                                "))
        End Sub

        ''' <summary>
        ''' Footer checkbox for marking a new entry as external medicine. Unlike chkNKA it is a
        ''' plain HTML input without AutoPostBack, so its state is only sent with the next postback.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildChkExtMed() As HtmlInputCheckBox
            Dim check As New HtmlInputCheckBox()
            check.TemplateControl = Me
            CType(check, IAttributeAccessor).SetAttribute("type", "checkbox")
            check.ID = "chkExtMed"
            CType(check, IAttributeAccessor).SetAttribute("title", "External Medicine")
            Return check
        End Function

        ''' <summary>
        ''' Footer hidden field for an external generic code. It is empty whenever the footer is
        ''' built and holds a value only if something sets it before the form posts.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildHidFooterExGenCode() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.Value = ""
            hidden.ID = "hidFooterExGenCode"
            Return hidden
        End Function

        ''' <summary>
        ''' Footer hidden field for an external medicine code. It also starts empty each time the
        ''' footer is built.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildHidFooterExMedCode() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.Value = ""
            hidden.ID = "hidFooterExMedCode"
            Return hidden
        End Function

        ''' <summary>
        ''' Generic-name input in the footer. It carries the Mandatory class and has browser
        ''' autocomplete turned off. MaxLength 50 only limits typing in the browser; the server
        ''' receives whatever is posted.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildTxtGeneric() As HtmlInputText
            Dim text As New HtmlInputText()
            text.TemplateControl = Me
            CType(text, IAttributeAccessor).SetAttribute("type", "text")
            CType(text, IAttributeAccessor).SetAttribute("class", "detail Mandatory")
            CType(text, IAttributeAccessor).SetAttribute("autocomplete", "off")
            text.MaxLength = 50
            ' HtmlInputControl takes the posted name from UniqueID and ignores this setter. The
            ' name attribute in the HTML therefore follows the control's place in the tree, not
            ' this string.
            text.Name = "txtGeneric"
            ' RenderPage's script focuses the element with id rptAllergy_txtGeneric, so renaming
            ' this input or the repeater affects that focus call.
            text.ID = "txtGeneric"
            CType(text, IAttributeAccessor).SetAttribute("style", "width: 98%; box-sizing: border-box")
            Return text
        End Function

        ''' <summary>
        ''' Empty hidden field next to txtGeneric, for the generic code of the entry being added.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildHidFooterGenericCode() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.Value = ""
            hidden.ID = "hidFooterGenericCode"
            Return hidden
        End Function

        ''' <summary>
        ''' Brand input in the footer. It has the same 50-character browser limit as txtGeneric but
        ''' not the Mandatory class.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildTxtBrand() As HtmlInputText
            Dim text As New HtmlInputText()
            text.TemplateControl = Me
            CType(text, IAttributeAccessor).SetAttribute("type", "text")
            CType(text, IAttributeAccessor).SetAttribute("class", "detail")
            CType(text, IAttributeAccessor).SetAttribute("autocomplete", "off")
            text.MaxLength = 50
            text.Name = "txtBrand"
            text.ID = "txtBrand"
            CType(text, IAttributeAccessor).SetAttribute("style", "width: 98%; box-sizing: border-box")
            Return text
        End Function

        ''' <summary>
        ''' Empty hidden item code placed next to the brand input in the footer.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildHidFootItemCode() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.Value = ""
            hidden.ID = "hidFootItemCode"
            Return hidden
        End Function

        ''' <summary>
        ''' Footer remarks input. It allows up to 500 characters in the browser, against 50 for the
        ''' name fields.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildTxtFooterRemarks() As HtmlInputText
            Dim text As New HtmlInputText()
            CType(text, IAttributeAccessor).SetAttribute("type", "text")
            CType(text, IAttributeAccessor).SetAttribute("class", "detail")
            CType(text, IAttributeAccessor).SetAttribute("autocomplete", "off")
            text.MaxLength = 500
            text.Name = "txtFooterRemarks"
            text.ID = "txtFooterRemarks"
            CType(text, IAttributeAccessor).SetAttribute("style", "width: 98%; box-sizing: border-box")
            Return text
        End Function

        ''' <summary>
        ''' Footer remarks cell. Its 25% width keeps it in line with the header and item remarks
        ''' cells.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildFooterRemarksCell() As HtmlTableCell
            Dim cell As New HtmlTableCell("td")
            cell.TemplateControl = Me
            CType(cell, IAttributeAccessor).SetAttribute("style", "width:25%")
            cell.ID = "tdFooterRemarks"
            Dim parser As IParserAccessor = cell
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                            "))
            Dim remarks As HtmlInputText = BuildTxtFooterRemarks()
            parser.AddParsedSubObject(remarks)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "                                        "))
            Return cell
        End Function

        ''' <summary>
        ''' Add button for the medicine footer. A click raises ItemCommand with CommandName "Add"
        ''' and an empty CommandArgument, so the command carries no row key. The entry being added
        ''' is whatever the footer inputs hold.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildAllergyImgAdd() As ImageButton
            Dim button As New ImageButton()
            button.TemplateControl = Me
            button.ApplyStyleSheetSkin(Me)
            button.ID = "imgAdd"
            button.CssClass = "NewButton"
            CType(button, IAttributeAccessor).SetAttribute("Style", "padding: 3px;margin-top:1px;margin-left:1px;width: 12px;")
            button.BorderStyle = BorderStyle.None
            button.CommandName = "Add"
            button.CommandArgument = ""
            button.ToolTip = "Add Item"
            CType(button, IAttributeAccessor).SetAttribute("src", "../Img/Ok.png")
            Return button
        End Function

        ''' <summary>
        ''' Runs once, when the repeater creates its footer after all the items. It builds one input
        ''' row with the same five column slots and widths as the item rows. Its last literal emits
        ''' the closing tbody and table tags, so the table holding the rows ends with this footer.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Sub BuildAllergyFooterTemplate(container As Control)
            Dim parser As IParserAccessor = container
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                    " & vbCrLf & "                                    <tr class="""">" & vbCrLf & "                                        <td style=""width:5%;text-align:center"">" & vbCrLf & "                                            "))
            Dim externalMedicine As HtmlInputCheckBox = BuildChkExtMed()
            parser.AddParsedSubObject(externalMedicine)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                            " & vbCrLf & "                                            "))
            Dim exGenCode As HtmlInputHidden = BuildHidFooterExGenCode()
            parser.AddParsedSubObject(exGenCode)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                            "))
            Dim exMedCode As HtmlInputHidden = BuildHidFooterExMedCode()
            parser.AddParsedSubObject(exMedCode)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        </td>" & vbCrLf & "                                        <td style=""width:30%"">" & vbCrLf & "                                            "))
            Dim generic As HtmlInputText = BuildTxtGeneric()
            parser.AddParsedSubObject(generic)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                            "))
            Dim genericCode As HtmlInputHidden = BuildHidFooterGenericCode()
            parser.AddParsedSubObject(genericCode)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        </td>" & vbCrLf & "                                        <td style=""width:30%"">" & vbCrLf & "                                            "))
            Dim brand As HtmlInputText = BuildTxtBrand()
            parser.AddParsedSubObject(brand)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                            "))
            Dim itemCode As HtmlInputHidden = BuildHidFootItemCode()
            parser.AddParsedSubObject(itemCode)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        </td>" & vbCrLf & "                                        "))
            Dim remarksCell As HtmlTableCell = BuildFooterRemarksCell()
            parser.AddParsedSubObject(remarksCell)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        <td style=""width:5%"">" & vbCrLf & "                                            "))
            Dim addButton As ImageButton = BuildAllergyImgAdd()
            parser.AddParsedSubObject(addButton)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        </td>" & vbCrLf & "                                    </tr>" & vbCrLf & "                                    " & vbCrLf & "                                                        </tbody>" & vbCrLf & "</table>" & vbCrLf & "                                "))
        End Sub

        ''' <summary>
        ''' Medicine-allergy repeater. Each template is wrapped in a CompiledTemplateBuilder, so its
        ''' build method runs once for the header, once per bound row and once for the footer.
        ''' Controls built inside templates are not stored in page fields, because every row gets
        ''' its own set.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildRptAllergy() As Repeater
            Dim list As New Repeater()
            rptAllergy = list
            list.TemplateControl = Me
            list.HeaderTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf BuildAllergyHeaderTemplate))
            list.ItemTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf BuildAllergyItemTemplate))
            list.FooterTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf BuildAllergyFooterTemplate))
            list.ID = "rptAllergy"
            ' When the data source is a DataSet, DataMember selects the table named Respiration.
            ' The other-allergy repeater names the same table.
            list.DataMember = "Respiration"
            Return list
        End Function

        ''' <summary>
        ''' Content of UpdPanel. It holds the hidden change marker, then a fixed-width bold box with
        ''' the NKA checkbox and its label, then the divAllergy container with the medicine
        ''' repeater.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Sub BuildUpdPanelContent(container As Control)
            Dim parser As IParserAccessor = container
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                    "))
            Dim changed As HtmlInputHidden = BuildHdnChanged()
            parser.AddParsedSubObject(changed)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        <div style="" width: 134px;padding-left:3px;box-sizing:border-box; color:black; /* margin-left: 500px; */font-weight: bold; margin-right: 11px;"">" & vbCrLf & "                            "))
            Dim noKnownAllergies As CheckBox = BuildChkNKA()
            parser.AddParsedSubObject(noKnownAllergies)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                            "))
            Dim allergyTip As HtmlGenericControl = BuildLblAllergyTip()
            parser.AddParsedSubObject(allergyTip)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                            " & vbCrLf & "                        </div>" & vbCrLf & "                        <div id=""divAllergy"" class=""InnerHeight"" style=""padding:3px;width:100%;box-sizing:border-box"">" & vbCrLf & "                            "))
            Dim allergyList As Repeater = BuildRptAllergy()
            parser.AddParsedSubObject(allergyList)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        </div>" & vbCrLf & "                    "))
        End Sub

        ''' <summary>
        ''' Medicine panel. It declares no triggers and keeps the default update mode, so it is
        ''' refreshed on every asynchronous postback, including the Save click registered on
        ''' UpdatePanel1.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildUpdPanel() As UpdatePanel
            Dim panel As New UpdatePanel()
            UpdPanel = panel
            panel.ContentTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf BuildUpdPanelContent))
            panel.ID = "UpdPanel"
            Return panel
        End Function

        ''' <summary>
        ''' Remarks header for the other-allergy table. Its 30% width matches tdotherRemarks in the
        ''' rows and tdotherFooterRemarks in the footer.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildOtherRemarksHeaderCell() As HtmlTableCell
            Dim cell As New HtmlTableCell("th")
            cell.TemplateControl = Me
            CType(cell, IAttributeAccessor).SetAttribute("style", "width:30%;white-space:normal !important")
            cell.ID = "tdotherheadRemarks"
            Dim parser As IParserAccessor = cell
            parser.AddParsedSubObject(New LiteralControl("Remarks "))
            Return cell
        End Function

        ''' <summary>
        ''' Uses the next two resource slices. The first runs from 1124 for 770 and ends at 1894.
        ''' The second runs from 1894 for 278 and ends at 2172, which is where the first slice in
        ''' BuildAllergiesForm begins.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Sub BuildOtherAllergyHeaderTemplate(container As Control)
            Dim parser As IParserAccessor = container
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(1124, 770, True))
            Dim remarksCell As HtmlTableCell = BuildOtherRemarksHeaderCell()
            parser.AddParsedSubObject(remarksCell)
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(1894, 278, True))
        End Sub

        ''' <summary>
        ''' Label for the allergy type text, bound to the ALGYTYPE column.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildLblAlgType() As Label
            Dim label As New Label()
            label.TemplateControl = Me
            label.ApplyStyleSheetSkin(Me)
            label.ID = "lblAlgType"
            AddHandler label.DataBinding, AddressOf DataBindLblAlgType
            Return label
        End Function

        ''' <summary>
        ''' ALGYTYPE is a different column from ALLERGYTYPE, which the hidden code and the remove
        ''' button read. The bound data must supply both columns.
        ''' </summary>
        Public Sub DataBindLblAlgType(sender As Object, e As EventArgs)
            Dim label As Label = CType(sender, Label)
            Dim container As RepeaterItem = CType(label.BindingContainer, RepeaterItem)
            label.Text = Convert.ToString(container.DataItem("ALGYTYPE"), CultureInfo.CurrentCulture)
        End Sub

        <DebuggerNonUserCode()>
        Private Function BuildLblOtherAllergy() As Label
            Dim label As New Label()
            label.TemplateControl = Me
            label.ApplyStyleSheetSkin(Me)
            label.ID = "lblOtherAllergy"
            AddHandler label.DataBinding, AddressOf DataBindLblOtherAllergy
            Return label
        End Function

        Public Sub DataBindLblOtherAllergy(sender As Object, e As EventArgs)
            Dim label As Label = CType(sender, Label)
            Dim container As RepeaterItem = CType(label.BindingContainer, RepeaterItem)
            label.Text = Convert.ToString(container.DataItem("OtherAllergy"), CultureInfo.CurrentCulture)
        End Sub

        ''' <summary>
        ''' Hidden field for the row's allergy type code, kept in the same cell as the allergy text.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildHidAllergyTypeCode() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            hidden.ID = "hidALLERGYTYPECode"
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            AddHandler hidden.DataBinding, AddressOf DataBindHidAllergyTypeCode
            Return hidden
        End Function

        ''' <summary>
        ''' Reads ALLERGYTYPE, the same column that DataBindImgOARemove uses as the remove command
        ''' argument.
        ''' </summary>
        Public Sub DataBindHidAllergyTypeCode(sender As Object, e As EventArgs)
            Dim hidden As HtmlInputHidden = CType(sender, HtmlInputHidden)
            Dim container As RepeaterItem = CType(hidden.BindingContainer, RepeaterItem)
            hidden.Value = Convert.ToString(container.DataItem("ALLERGYTYPE"), CultureInfo.CurrentCulture)
        End Sub

        ''' <summary>
        ''' Label for the other-allergy remarks. BuildOtherRemarksCell places it in tdotherRemarks.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildLblOtherRemarks() As Label
            Dim label As New Label()
            label.ApplyStyleSheetSkin(Me)
            label.ID = "lblOtherRemarks"
            AddHandler label.DataBinding, AddressOf DataBindLblOtherRemarks
            Return label
        End Function

        ''' <summary>
        ''' Reads the column named Remarks, spelled with a capital R, while the medicine repeater
        ''' reads remarks.
        ''' </summary>
        Public Sub DataBindLblOtherRemarks(sender As Object, e As EventArgs)
            Dim label As Label = CType(sender, Label)
            Dim container As RepeaterItem = CType(label.BindingContainer, RepeaterItem)
            label.Text = Convert.ToString(container.DataItem("Remarks"), CultureInfo.CurrentCulture)
        End Sub

        ''' <summary>
        ''' Remarks cell for each other-allergy row. word-break lets long text wrap inside the 30%
        ''' column.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildOtherRemarksCell() As HtmlTableCell
            Dim cell As New HtmlTableCell("td")
            cell.TemplateControl = Me
            CType(cell, IAttributeAccessor).SetAttribute("style", "white-space: normal !important;word-break: break-word;;width:30%")
            cell.ID = "tdotherRemarks"
            Dim parser As IParserAccessor = cell
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                            "))
            Dim remarks As Label = BuildLblOtherRemarks()
            parser.AddParsedSubObject(remarks)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        "))
            Return cell
        End Function

        ''' <summary>
        ''' Remove button for other allergies. Its CommandArgument is the row's ALLERGYTYPE rather
        ''' than an item code, so two rows of the same type send the same argument and cannot be
        ''' told apart by it alone.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildImgOARemove() As ImageButton
            Dim button As New ImageButton()
            button.TemplateControl = Me
            button.ApplyStyleSheetSkin(Me)
            button.ID = "imgOARemove"
            button.BorderStyle = BorderStyle.None
            button.CssClass = "NewButton"
            CType(button, IAttributeAccessor).SetAttribute("Style", "padding: 0px;margin-top:1px;margin-left:1px;width: 18px;")
            button.CommandName = "Remove"
            CType(button, IAttributeAccessor).SetAttribute("src", "../Img/boxclose.png")
            AddHandler button.DataBinding, AddressOf DataBindImgOARemove
            Return button
        End Function

        ''' <summary>
        ''' For example, a row whose ALLERGYTYPE is "F" gives a button whose Remove command carries
        ''' "F". A null value gives an empty argument.
        ''' </summary>
        Public Sub DataBindImgOARemove(sender As Object, e As EventArgs)
            Dim button As ImageButton = CType(sender, ImageButton)
            Dim container As RepeaterItem = CType(button.BindingContainer, RepeaterItem)
            button.CommandArgument = Convert.ToString(container.DataItem("ALLERGYTYPE"), CultureInfo.CurrentCulture)
        End Sub

        ''' <summary>
        ''' Item row for other allergies, with cells for the type label (30%), the allergy text plus
        ''' hidden type code (35%), the remarks (30%) and the remove button (5%), 100% in total.
        ''' Unlike the medicine rows, the tr is opened and closed by literals in this method.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Sub BuildOtherAllergyItemTemplate(container As Control)
            Dim parser As IParserAccessor = container
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                    <tr class="""">" & vbCrLf & "                                        " & vbCrLf & "                                        <td style=""width:30%;white-space:normal !important;padding-left:10px"">" & vbCrLf & "                                            "))
            Dim allergyType As Label = BuildLblAlgType()
            parser.AddParsedSubObject(allergyType)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        </td>" & vbCrLf & "                                        <td style=""white-space:normal !important;width:35%;"" >" & vbCrLf & "                                            "))
            Dim otherAllergy As Label = BuildLblOtherAllergy()
            parser.AddParsedSubObject(otherAllergy)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                            "))
            Dim allergyTypeCode As HtmlInputHidden = BuildHidAllergyTypeCode()
            parser.AddParsedSubObject(allergyTypeCode)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        </td>" & vbCrLf & "                                        "))
            Dim remarksCell As HtmlTableCell = BuildOtherRemarksCell()
            parser.AddParsedSubObject(remarksCell)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        <td style=""width:5%;white-space:normal !important"">" & vbCrLf & "                                            "))
            Dim removeButton As ImageButton = BuildImgOARemove()
            parser.AddParsedSubObject(removeButton)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        </td>" & vbCrLf & "                                    </tr>" & vbCrLf & "                                "))
        End Sub

        ''' <summary>
        ''' The drop-down posts the one-letter Value, and the user sees the Text. This item posts F.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildFoodAllergiesItem() As ListItem
            Dim item As New ListItem()
            item.Value = "F"
            item.Text = "Food Allergies"
            Return item
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildSeasonalAllergiesItem() As ListItem
            Dim item As New ListItem()
            item.Value = "S"
            item.Text = "Seasonal Allergies"
            Return item
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildPetAllergiesItem() As ListItem
            Dim item As New ListItem()
            item.Value = "P"
            item.Text = "Pet Allergies"
            Return item
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildEnvironmentalAllergiesItem() As ListItem
            Dim item As New ListItem()
            item.Value = "E"
            item.Text = "Enviormental Allergies"
            Return item
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildOtherAllergiesItem() As ListItem
            Dim item As New ListItem()
            item.Value = "O"
            item.Text = "Other Allergies "
            Return item
        End Function

        ''' <summary>
        ''' Adds the five types in display order: Food, Seasonal, Pet, Environmental, Other. No item
        ''' is marked selected, so the list shows and posts F until the user picks another.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Sub BuildAllergyTypeItems(items As ListItemCollection)
            Dim food As ListItem = BuildFoodAllergiesItem()
            items.Add(food)
            Dim seasonal As ListItem = BuildSeasonalAllergiesItem()
            items.Add(seasonal)
            Dim pet As ListItem = BuildPetAllergiesItem()
            items.Add(pet)
            Dim environmental As ListItem = BuildEnvironmentalAllergiesItem()
            items.Add(environmental)
            Dim other As ListItem = BuildOtherAllergiesItem()
            items.Add(other)
        End Sub

        ''' <summary>
        ''' Allergy type drop-down in the other-allergy footer. It gets its fixed items here and is
        ''' not data bound.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildDpAllergyType() As DropDownList
            Dim list As New DropDownList()
            list.TemplateControl = Me
            list.ApplyStyleSheetSkin(Me)
            list.ID = "dpAllergyType"
            CType(list, IAttributeAccessor).SetAttribute("Style", "width: 98%; box-sizing: border-box")
            BuildAllergyTypeItems(list.Items)
            Return list
        End Function

        ''' <summary>
        ''' Free-text allergy name in the other-allergy footer. It carries the Mandatory class and a
        ''' 50-character browser limit.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildTxtOtherAllergy() As HtmlInputText
            Dim text As New HtmlInputText()
            text.TemplateControl = Me
            CType(text, IAttributeAccessor).SetAttribute("type", "text")
            CType(text, IAttributeAccessor).SetAttribute("class", "detail Mandatory")
            CType(text, IAttributeAccessor).SetAttribute("autocomplete", "off")
            text.MaxLength = 50
            text.Name = "txtOtherAllergy"
            text.ID = "txtOtherAllergy"
            CType(text, IAttributeAccessor).SetAttribute("style", "width: 98%; box-sizing: border-box")
            Return text
        End Function

        ''' <summary>
        ''' Remarks input in the other-allergy footer, with a 500-character browser limit.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildTxtFooterOtherRemarks() As HtmlInputText
            Dim text As New HtmlInputText()
            CType(text, IAttributeAccessor).SetAttribute("type", "text")
            CType(text, IAttributeAccessor).SetAttribute("class", "detail")
            CType(text, IAttributeAccessor).SetAttribute("autocomplete", "off")
            text.MaxLength = 500
            ' This Name is the same string given to txtOtherAllergy. Because HtmlInputControl
            ' ignores the Name setter, the two inputs still post under different names taken from
            ' their UniqueIDs.
            text.Name = "txtOtherAllergy"
            text.ID = "txtFooterOtherRemarks"
            CType(text, IAttributeAccessor).SetAttribute("style", "width: 98%; box-sizing: border-box")
            Return text
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildOtherFooterRemarksCell() As HtmlTableCell
            Dim cell As New HtmlTableCell("td")
            cell.TemplateControl = Me
            cell.ID = "tdotherFooterRemarks"
            CType(cell, IAttributeAccessor).SetAttribute("style", "width:30%")
            Dim parser As IParserAccessor = cell
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                            "))
            Dim remarks As HtmlInputText = BuildTxtFooterOtherRemarks()
            parser.AddParsedSubObject(remarks)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        "))
            Return cell
        End Function

        ''' <summary>
        ''' Add button for the other-allergy footer. It shares the ID imgAdd with the medicine
        ''' footer's button, which works because each footer is a RepeaterItem and so its own naming
        ''' container.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildOtherAllergyImgAdd() As ImageButton
            Dim button As New ImageButton()
            button.TemplateControl = Me
            button.ApplyStyleSheetSkin(Me)
            button.ID = "imgAdd"
            button.CssClass = "NewButton"
            CType(button, IAttributeAccessor).SetAttribute("Style", "padding: 3px;margin-top:1px;margin-left:1px;width: 12px;")
            button.BorderStyle = BorderStyle.None
            button.CommandName = "Add"
            button.CommandArgument = ""
            button.ToolTip = "Add Item"
            CType(button, IAttributeAccessor).SetAttribute("src", "../Img/Ok.png")
            Return button
        End Function

        ''' <summary>
        ''' Footer input row with the type drop-down (30%), allergy text (35%), remarks (30%) and
        ''' Add button (5%). Its last literal closes the tbody and table of the other-allergy list.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Sub BuildOtherAllergyFooterTemplate(container As Control)
            Dim parser As IParserAccessor = container
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "                                    <tr class="""">" & vbCrLf & "                                        <td style=""width: 30%;padding-left:10px"">" & vbCrLf & "                                            "))
            Dim allergyType As DropDownList = BuildDpAllergyType()
            parser.AddParsedSubObject(allergyType)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        </td>" & vbCrLf & "                                        <td style=""width:35%"">" & vbCrLf & "                                            "))
            Dim otherAllergy As HtmlInputText = BuildTxtOtherAllergy()
            parser.AddParsedSubObject(otherAllergy)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        </td>" & vbCrLf & "                                        "))
            Dim remarksCell As HtmlTableCell = BuildOtherFooterRemarksCell()
            parser.AddParsedSubObject(remarksCell)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        <td style=""width:5%"">" & vbCrLf & "                                            "))
            Dim addButton As ImageButton = BuildOtherAllergyImgAdd()
            parser.AddParsedSubObject(addButton)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        </td>" & vbCrLf & "                                    </tr>" & vbCrLf & "                                    </tbody>" & vbCrLf & "                           </table>" & vbCrLf & "                                "))
        End Sub

        ''' <summary>
        ''' Other-allergy repeater. It uses the same per-header, per-row and per-footer template
        ''' building as rptAllergy and the same DataMember.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildRptOtherAllergy() As Repeater
            Dim list As New Repeater()
            rptOtherAllergy = list
            list.TemplateControl = Me
            list.HeaderTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf BuildOtherAllergyHeaderTemplate))
            list.ItemTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf BuildOtherAllergyItemTemplate))
            list.FooterTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf BuildOtherAllergyFooterTemplate))
            list.ID = "rptOtherAllergy"
            list.DataMember = "Respiration"
            Return list
        End Function

        ''' <summary>
        ''' Content of UpdatePanel1. It holds the other-allergy repeater inside an InnerHeight div,
        ''' followed by an empty divChart element.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Sub BuildUpdatePanel1Content(container As Control)
            Dim parser As IParserAccessor = container
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        <div class=""InnerHeight"" style=""padding:3px;width:100%;box-sizing:border-box"">" & vbCrLf & "                            "))
            Dim otherAllergyList As Repeater = BuildRptOtherAllergy()
            parser.AddParsedSubObject(otherAllergyList)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        </div>" & vbCrLf & "                   " & vbCrLf & "        " & vbCrLf & "    <div id=""divChart"">" & vbCrLf & "    </div>" & vbCrLf & "        " & vbCrLf & "         "))
        End Sub

        ''' <summary>
        ''' Trigger on btSave's Click event. The button sits outside UpdatePanel1, after it in the
        ''' form, and this trigger makes its click an asynchronous postback that refreshes the
        ''' panel. The ID is looked up by name at run time, so renaming the button without changing
        ''' this string breaks the trigger.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildSaveTrigger() As AsyncPostBackTrigger
            Dim trigger As New AsyncPostBackTrigger()
            trigger.ControlID = "btSave"
            trigger.EventName = "Click"
            Return trigger
        End Function

        <DebuggerNonUserCode()>
        Private Sub BuildUpdatePanel1Triggers(triggers As UpdatePanelTriggerCollection)
            Dim saveTrigger As AsyncPostBackTrigger = BuildSaveTrigger()
            triggers.Add(saveTrigger)
        End Sub

        ''' <summary>
        ''' Builds UpdatePanel1 and adds the Save trigger to its trigger collection before returning
        ''' it.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildUpdatePanel1() As UpdatePanel
            Dim panel As New UpdatePanel()
            UpdatePanel1 = panel
            panel.ContentTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf BuildUpdatePanel1Content))
            panel.ID = "UpdatePanel1"
            BuildUpdatePanel1Triggers(panel.Triggers)
            Return panel
        End Function

        ''' <summary>
        ''' Save button, placed outside both panels. The Alt+S in its text is only a caption;
        ''' nothing here binds a key to it.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildBtSave() As Button
            Dim button As New Button()
            btSave = button
            button.ApplyStyleSheetSkin(Me)
            button.ID = "btSave"
            button.CssClass = "NewButton"
            button.Text = "Save[Alt+S]"
            CType(button, IAttributeAccessor).SetAttribute("Style", "margin-right: 25px;min-width:100px;height:30px;")
            Return button
        End Function

        ''' <summary>
        ''' Builds the form in order: ScriptManager, medicine panel, other-allergy panel, Save
        ''' button. Three resource slices sit between them: 2172 for 1137 ending at 3309, 3309 for
        ''' 626 ending at 3935, and 3935 for 583 ending at 4518. Each slice starts where the
        ''' previous one ends.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function BuildAllergiesForm() As HtmlForm
            Dim form As New HtmlForm()
            Allergies = form
            form.ID = "Allergies"
            Dim parser As IParserAccessor = form
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "        "))
            Dim manager As ScriptManager = BuildScriptManager1()
            parser.AddParsedSubObject(manager)
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(2172, 1137, True))
            Dim allergyPanel As UpdatePanel = BuildUpdPanel()
            parser.AddParsedSubObject(allergyPanel)
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(3309, 626, True))
            Dim otherAllergyPanel As UpdatePanel = BuildUpdatePanel1()
            parser.AddParsedSubObject(otherAllergyPanel)
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(3935, 583, True))
            Dim saveButton As Button = BuildBtSave()
            parser.AddParsedSubObject(saveButton)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        </div>" & vbCrLf & "    "))
            Return form
        End Function

        ''' <summary>
        ''' Calls InitializeCulture before creating any control, then adds the form as the page's
        ''' only parsed child and switches rendering to RenderPage. Because the form is the only
        ''' child, RenderPage can reach it as Controls(0).
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Sub BuildControlTree(pageControl As emr_allergies_aspx)
            InitializeCulture()
            Dim form As HtmlForm = BuildAllergiesForm()
            Dim parser As IParserAccessor = pageControl
            parser.AddParsedSubObject(form)
            pageControl.SetRenderMethodDelegate(New RenderMethod(AddressOf RenderPage))
        End Sub

        ''' <summary>
        ''' Writes the whole response. Resource slices carry the markup and script outside the form.
        ''' Seven writes splice in five request values: FrmPage twice, Popup, LAB, CallFrom twice
        ''' and DoCode. Request looks each key up in the query string, form, cookies and server
        ''' variables. JavaScriptStringEncode escapes quotes and backslashes so each value stays
        ''' inside its script string, and a missing key gives an empty string. The slices run on
        ''' from 4518 to 5542, 5898, 7075, 7619, 8367 and 17439, and the last one ends at 25883.
        ''' </summary>
        Private Sub RenderPage(writer As HtmlTextWriter, parameterContainer As Control)
            Me.WriteUTF8ResourceString(writer, 4518, 1024, True)
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("FrmPage")))
            Me.WriteUTF8ResourceString(writer, 5542, 356, True)
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("Popup")))
            Me.WriteUTF8ResourceString(writer, 5898, 1177, True)
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("FrmPage")))
            Me.WriteUTF8ResourceString(writer, 7075, 544, True)
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("LAB")))
            Me.WriteUTF8ResourceString(writer, 7619, 748, True)
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("CallFrom")))
            ' Fixed script that closes the quote after the CallFrom value and compares it with
            ' "CE". For any other value, empty included, it focuses rptAllergy_txtGeneric. It then
            ' opens another quoted comparison, which the next write fills.
            writer.Write("' != ""CE"") {" & vbCrLf & "                    $('#rptAllergy_txtGeneric').focus();" & vbCrLf & "                }" & vbCrLf & "            });" & vbCrLf & vbCrLf & "            if ('")
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("CallFrom")))
            Me.WriteUTF8ResourceString(writer, 8367, 9072, True)
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("DoCode")))
            Me.WriteUTF8ResourceString(writer, 17439, 8444, True)
            ' Controls(0) is the form added in BuildControlTree. It renders after the last slice,
            ' and the closing body and html tags follow it.
            parameterContainer.Controls(0).RenderControl(writer)
            writer.Write(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf)
        End Sub

        ''' <summary>
        ''' The resource pointer must be set before BuildControlTree, because the resource-based
        ''' literals read from it; the dependencies are added afterwards. ValidateInput turns on
        ''' request validation for the form, query string and cookie collections, so later reads,
        ''' such as those in RenderPage, are checked when accessed.
        ''' </summary>
        <DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            Me.SetStringResourcePointer(stringResource, 0)
            BuildControlTree(Me)
            AddWrappedFileDependencies(fileDependencies)
            Request.ValidateInput()
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            Return -417469669
        End Function

        ''' <summary>
        ''' Passes the request straight to the base Page processing, which drives the page life
        ''' cycle for this instance.
        ''' </summary>
        <DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(context As HttpContext)
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
