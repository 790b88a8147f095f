<%@ Page Language="VB" AutoEventWireup="false" CodeFile="Allergies.aspx.vb" Inherits="EMR_Allergies" %>

<!DOCTYPE html>
<html>
<head>
    <link href="../Style/style.css" rel="stylesheet" />
    <link href="../Style/PageStyle.css" rel="stylesheet" />
    <link href="../Style/Popup.css" rel="stylesheet" />
    <link href="../Bootstrap/css/bootstrap.min.css" rel="stylesheet" />
    <link href="../Style/pagePopup.css" rel="stylesheet" />
    <script src="../Script/Jquery/jquery-1.4.1.min.js"></script>
    <script src="../Bootstrap/js/bootstrap.js"></script>
    <script src="../Skin/skinning.js"></script>
    <script src="../Script/common.js"></script>
    <script src="../Script/Jquery/jquery-ui.js"></script>
    <script src="../Script/Pager.js"></script>
    <script src="../Script/FrmCommon.js"></script>
    <script src="../Script/AutoCompletes.js?ver=1.02"></script>
    <script src="../Script/CalendarPicker.js"></script>
    <script src="../Emr/js/emrForCalendar.js?t=01062018"></script>
    <script src="js/allergies.js?t=18032019&v=1"></script>
    <style>
        #btSave { width: calc(100% / 14 - 1px); }
        .detail.Mandatory {
            background-color: #c8edff;border-color:#6495c1 !important
        }
    </style>
    <script type="text/javascript">
            $(document).ready(function () {
                if ('<%=HttpUtility.JavaScriptStringEncode(Request("FrmPage"))%>' == "IP") {
                    $("#lblAllergyTip").text("Nil Entry");
                    $("#lblAllergyTip").attr('title', 'Nil Entry');
                }
                if ('<%=HttpUtility.JavaScriptStringEncode(Request("Popup"))%>' == "Amb") {
                    $('#btSave').hide();
                }
                if ('<%=HttpUtility.JavaScriptStringEncode(Request("FrmPage"))%>' == "IP" || '<%=HttpUtility.JavaScriptStringEncode(Request("LAB"))%>' == "False" || '<%=HttpUtility.JavaScriptStringEncode(Request("CallFrom"))%>' != "CE") {
                    $('#rptAllergy_txtGeneric').focus();
                }
            });

            if ('<%=HttpUtility.JavaScriptStringEncode(Request("CallFrom"))%>' != "CE") {
                getAllergyDisplay();
            }
            else {
                //--call from CE Screen --
                $('#tbgrid tr').each(function () {
                    $(this).find('input.ddlSelect').val("");
                });
                $('#tbgrid tr').each(function () {
                    $(this).find('input.ddlSelect').val("");
                });
                $('#tbgrid tr').each(function () {
                    $(this).find('input.ddlSelect').val("");
                });
                //--end call from CE Screen --

            }
            function InitialData(e, t) {
                var httpVars = getQueryParams(document.location.search);

                pid = httpVars["PatientCode"] || ''
                patname = httpVars["PatientName"] || ''
                patage = httpVars["Age"] || ''
                patsex = httpVars["Gender"] || ''
                facility = httpVars["FACILITY"] || ''
                if ((httpVars["FacilityName"] || '') != "" && (httpVars["FacilityName"] || '') != "undefined") {
                    facility = httpVars["FacilityName"]
                }
                DoCode = '<%=HttpUtility.JavaScriptStringEncode(Request("DoCode"))%>'
                docFrom = httpVars["FrmPage"] || ''
                mlcno = httpVars["MLCNO"] || ''
                stage = httpVars["status"] || ''
                ptype = "COMMON"
                bname = 'LANSATIA'
                Popup = httpVars["Popup"] || ''
                OPno = httpVars["OPno"] || ''

                callfrom = httpVars["CallFrom"] || ''
                if (callfrom == "IP") {
                    AdmNo = httpVars["OPno"] || ''
                }
                DrWiseTag = httpVars["DrWiseTag"] || ''
                lgusrname = httpVars["Uid"] || ''
                if (Popup == "Amb") {
                    pid = httpVars["PatientID"] || ''
                }

                math = Math.floor(Math.random() * 10000000000)
                $('#spnPatinfo').text(pid + ' : ' + patname + ' (' + patage + ' / ' + patsex + ')').append('<br/> ')
                $("#spnPatinfo").append($('<span></span>').text('DO NAME :' + $(window.parent.document.getElementById(httpVars["DocName"] || '')).val()))

                if ($("#rptAllergy input[id$=hdnChanged]").val() == "" || $("#rptAllergy input[id$=hdnChanged]").val() == null) {

                    $('#lblAllergyTip').show();
                } else if (callfrom == "IP") {

                    $('#lblAllergyTip').show();
                }
                else {
                    if ($("#rptAllergy input[id$=hdnChanged]").val() == "True") {
                        $('#lblAllergyTip').show();

                    }
                    else {
                        $('#lblAllergyTip').hide();

                    }
                }

                if (callfrom == 'CE') {
                    $('#txtBrand').attr('question', 'BRAND')
                    $('#txtGeneric').attr('question', 'GENERIC')
                    $('#txtFooterRemarks').attr('question', 'REMARKS')
                }
                else if (callfrom == 'IP') {
                    $('#txtBrand').attr('question', 'BRAND')
                    $('#txtGeneric').attr('question', 'GENERIC')
                    $('#txtFooterRemarks').attr('question', 'REMARKS')
                    $('#txtGeneric').attr('OrderBy', '11')
                    $('#txtBrand').attr('OrderBy', '12')
                    $('#txtFooterRemarks').attr('OrderBy', '13')
                }
                else {
                    if ($('#hidLockStatus').val() == "L-1") {
                        $('#hidSaveStatus').val('UnLock')
                        $('#tbAVA').find('input,textarea,select').attr('disabled', true)
                        $('#tbOA').find('input,textarea,select').attr('disabled', true)
                        $('#btSave').hide();

                    }
                    $('#txtBrand').attr('question', 'BRAND')
                    $('#txtGeneric').attr('question', 'GENERIC')
                    $('#txtFooterRemarks').attr('question', 'REMARKS')
                }

                Fillrespheader();

                if ((httpVars["DocCode"] || '') == '0') {
                    $("#btSave").hide()

                }
                ScaleDesign();

            }
    </script>
</head>
<body>
    <div id="divAllergies" style="box-sizing: border-box; width: 100%; height: auto;">
    </div>
    <form id="Allergies" runat="server">

        <asp:ScriptManager ID="ScriptManager1" runat="server"></asp:ScriptManager>
        <div style="width: 100%; height: 100%; overflow: auto; font-size: 12px;">
            <div style="width: 100%; height: 73%; box-sizing: border-box; overflow: auto">

                <asp:UpdatePanel ID="UpdPanel" runat="server">
                    <ContentTemplate>
                    <input type="hidden" id="hdnChanged" runat="server" />
                        <div style=" width: 134px;padding-left:3px;box-sizing:border-box; color:black; /* margin-left: 500px; */font-weight: bold; margin-right: 11px;">
                            <asp:CheckBox ID="chkNKA" runat="server" ToolTip="No Known Allergies" AutoPostBack="True" ></asp:CheckBox>
                            <label title="No Known Allergies" id="lblAllergyTip" runat="server" for="chkNKA">
                                No Known Allergies</label>
                            
                        </div>
                        <div id="divAllergy" class="InnerHeight" style="padding:3px;width:100%;box-sizing:border-box">
                            <asp:Repeater ID="rptAllergy" runat="server" DataMember="Respiration">
                                <HeaderTemplate>
                                    <table id="tbAVA" style="margin-bottom: 0px; background-color: #dddddd;table-layout: fixed;border-collapse: collapse;font-size: 12px;width:100%;border:1px solid;word-wrap: break-word;box-sizing:border-box">
                                        <thead>
                                            <tr>
                                                <th style="width:5%">
                                                    <input class="ddlSelect" type="hidden">
                                                </th>
                                                <th style="width:30%">Generic 
                                                </th>
                                                <th style="width:30%">Brand 
                                                </th>
                                                <th style="width:25%;white-space:normal !important" id="tdheadRemarks" runat="server">Remarks</th>
                                                <th style="width:5%">
                                                </th>
                                            </tr>
                                        </thead>
                                        <tbody id="tbgrid">

                                </HeaderTemplate>
                                <ItemTemplate>
                                    <tr>
                                        <td style="width:5% !important;white-space:normal !important">
                                            <%# IIf(Container.DataItem("ExternalMedicine") = "Y", "<span style='color:red;text-align:right;font-weight:bold;'> E </span>", "")%>
                                            <input type="hidden" value='<%# Convert.ToString(Container.DataItem("ExternalMedicine"))%>' id="hidExternalMedicine" runat="server">
                                            <input type="hidden" value='<%# Convert.ToString(Container.DataItem("ExtMedCode"))%>' id="hidExmedCode" runat="server">
                                            <input type="hidden" value='<%# Convert.ToString(Container.DataItem("ExGenCode"))%>' id="hidExGenCode" runat="server">
                                        </td>
                                        
                                        <td style="width:30% !important;white-space:normal !important">
                                            <asp:Label ID="lblGName" runat="server" Text='<%# Convert.ToString(Container.DataItem("GenericName"))%>'></asp:Label>
                                        </td>
                                        <td style="width:30%;white-space:normal !important">
                                            <asp:Label ID="lblBName" runat="server" Text='<%# Convert.ToString(Container.DataItem("MedicineItem"))%>'></asp:Label>
                                            <input id="hidGenericCode" type="hidden" value='<%# Convert.ToString(Container.DataItem("GenericCode"))%>' runat="server">
                                        </td>
                                        <td style="width:25%;white-space:normal !important;word-break: break-word;" id="tdRemarks" runat="server">
                                            <asp:Label ID="lblRemarks" runat="server" Text='<%# Convert.ToString(Container.DataItem("remarks"))%>'></asp:Label>

                                        </td>
                                        <td style="width:5%;white-space:normal !important">
                                            <asp:ImageButton ID="imgRemove" runat="server" BorderStyle="None" CssClass="NewButton" Style="padding: 0px;margin-top:1px;margin-left:1px;width: 18px;" CommandName="Remove" src="../Img/boxclose.png"
                                                CommandArgument='<%#Container.DataItem("ItemCode")%>' />
                                        </td>
                                    </tr>
                                </ItemTemplate>
                                <FooterTemplate>
                                    
                                    <tr class="">
                                        <td style="width:5%;text-align:center">
                                            <input type="checkbox" id="chkExtMed" runat="server" title="External Medicine">
                                            
                                            <input type="hidden" value="" id="hidFooterExGenCode" runat="server">
                                            <input type="hidden" value="" id="hidFooterExMedCode" runat="server">
                                        </td>
                                        <td style="width:30%">
                                            <input type="text" class="detail Mandatory" autocomplete="off" maxlength="50" name="txtGeneric" id="txtGeneric" runat="server" style="width: 98%; box-sizing: border-box" />
                                            <input type="hidden" value="" id="hidFooterGenericCode" runat="server">
                                        </td>
                                        <td style="width:30%">
                                            <input type="text" class="detail" autocomplete="off" maxlength="50" name="txtBrand" id="txtBrand" runat="server" style="width: 98%; box-sizing: border-box" />
                                            <input type="hidden" value="" id="hidFootItemCode" runat="server">
                                        </td>
                                        <td style="width:25%" id="tdFooterRemarks" runat="server">
                                            <input type="text" class="detail" autocomplete="off" maxlength="500" name="txtFooterRemarks" id="txtFooterRemarks" runat="server" style="width: 98%; box-sizing: border-box" />

                                        </td>
                                        <td style="width:5%">
                                            <asp:ImageButton ID="imgAdd" runat="server" CssClass="NewButton" Style="padding: 3px;margin-top:1px;margin-left:1px;width: 12px;" BorderStyle="None" CommandName="Add" CommandArgument="" ToolTip="Add Item" src="../Img/Ok.png" />
                                        </td>
                                    </tr>
                                    
                                                        </tbody>
</table>
                                </FooterTemplate>
                            </asp:Repeater>
                        </div>
                    </ContentTemplate>
                </asp:UpdatePanel>
                <asp:UpdatePanel ID="UpdatePanel1" runat="server">
                    <ContentTemplate>
                        <div class="InnerHeight" style="padding:3px;width:100%;box-sizing:border-box">
                            <asp:Repeater ID="rptOtherAllergy" runat="server" DataMember="Respiration">
                                <HeaderTemplate>
                                    <table style="margin-bottom: 0px; background-color: #dddddd;table-layout: fixed;border-collapse: collapse;font-size: 12px;width:100%;border:1px solid;word-wrap: break-word;box-sizing:border-box">
                                        <thead>
                                            <tr>
                                                
                                                <th style="width:30%;white-space:normal !important;padding-left:10px" >ALLERGY TYPE 
                                                </th>
                                                <td style="white-space: normal !important;width:35%"></td>
                                                <th style="width:30%;white-space:normal !important" id="tdotherheadRemarks" runat="server">Remarks </th>
                                                <th style="width:5%">
                                                </th>
                                            </tr>
                                        </thead>
                                        <tbody id="tbOtherAllergy">
                                </HeaderTemplate>
                                <ItemTemplate>
                                    <tr class="">
                                        
                                        <td style="width:30%;white-space:normal !important;padding-left:10px">
                                            <asp:Label ID="lblAlgType" runat="server" Text='<%# Convert.ToString(Container.DataItem("ALGYTYPE"))%>'></asp:Label>
                                        </td>
                                        <td style="white-space:normal !important;width:35%;" >
                                            <asp:Label ID="lblOtherAllergy" runat="server" Text='<%# Convert.ToString(Container.DataItem("OtherAllergy"))%>'></asp:Label>
                                            <input id="hidALLERGYTYPECode" type="hidden" value='<%# Convert.ToString(Container.DataItem("ALLERGYTYPE"))%>' runat="server">
                                        </td>
                                        <td style="white-space: normal !important;word-break: break-word;;width:30%" id="tdotherRemarks" runat="server">
                                            <asp:Label ID="lblOtherRemarks" runat="server" Text='<%# Convert.ToString(Container.DataItem("Remarks"))%>'></asp:Label>
                                        </td>
                                        <td style="width:5%;white-space:normal !important">
                                            <asp:ImageButton ID="imgOARemove" runat="server" BorderStyle="None" CssClass="NewButton" Style="padding: 0px;margin-top:1px;margin-left:1px;width: 18px;" CommandName="Remove" src="../Img/boxclose.png"
                                                CommandArgument='<%#Container.DataItem("ALLERGYTYPE")%>' />
                                        </td>
                                    </tr>
                                </ItemTemplate>
                                <FooterTemplate>

                                    <tr class="">
                                        <td style="width: 30%;padding-left:10px">
                                            <asp:DropDownList ID="dpAllergyType" runat="server" Style="width: 98%; box-sizing: border-box">
                                                <asp:ListItem Text="Food Allergies" Value="F" />
                                                <asp:ListItem Text="Seasonal Allergies" Value="S" />
                                                <asp:ListItem Text="Pet Allergies" Value="P" />
                                                <asp:ListItem Text="Enviormental Allergies" Value="E" />
                                                <asp:ListItem Text="Other Allergies " Value="O" />
                                            </asp:DropDownList>
                                        </td>
                                        <td style="width:35%">
                                            <input type="text" class="detail Mandatory" autocomplete="off" maxlength="50" name="txtOtherAllergy" id="txtOtherAllergy" runat="server" style="width: 98%; box-sizing: border-box" />
                                        </td>
                                        <td id="tdotherFooterRemarks" runat="server" style="width:30%">
                                            <input type="text" class="detail" autocomplete="off" maxlength="500" name="txtOtherAllergy" id="txtFooterOtherRemarks" runat="server" style="width: 98%; box-sizing: border-box" />
                                        </td>
                                        <td style="width:5%">
                                            <asp:ImageButton ID="imgAdd" runat="server" CssClass="NewButton" Style="padding: 3px;margin-top:1px;margin-left:1px;width: 12px;" BorderStyle="None" CommandName="Add" CommandArgument="" ToolTip="Add Item" src="../Img/Ok.png" />
                                        </td>
                                    </tr>
                                    </tbody>
                           </table>
                                </FooterTemplate>
                            </asp:Repeater>
                        </div>
                   
        
    <div id="divChart">
    </div>
        
         </ContentTemplate>
                    <Triggers>
                        <asp:AsyncPostBackTrigger ControlID="btSave" EventName="Click" />
                    </Triggers>
                </asp:UpdatePanel>

            </div>
        </div>
        <div style="width: 100%; height: 6%; background-color: #054771; box-sizing: border-box">
            <asp:Button ID="btSave" runat="server" CssClass="NewButton" Text="Save[Alt+S]" Style="margin-right: 25px;min-width:100px;height:30px;" />
        </div>
    </form>
</body>
</html>
