<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="SurgeryDiagnosis.aspx.vb"
    Inherits="Theatre_SurgeryDiagnosis" %>

<!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">
<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
    <title></title>

    <link href="../css/EMRStyle.css" rel="stylesheet" type="text/css" />
    <link href="../css/EMRPatientRecord.css" rel="stylesheet" type="text/css" />
    <link href="../css/NSStyle.css" rel="stylesheet" type="text/css" />
    <link href="../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css" rel="stylesheet"
        type="text/css" />
    <link href="../CSS/jquery.datetimepicker.css" rel="stylesheet" type="text/css" />


    <script src="../Scripts/jquery-3.1.0.min.js" type="text/javascript"></script>

    <script src="../Scripts/Common.js" type="text/javascript"></script>

    <script src="../Scripts/jquery.datetimepicker.js" type="text/javascript"></script>

    <script src="../Scripts/DateTimeValidation.js" type="text/javascript"></script>

    <script src="../Theatre/Scripts/SugeryDiagnosis.js" type="text/javascript"></script>

    <script type="text/javascript">

        page = '<%= HttpUtility.JavaScriptStringEncode(Request("Page")) %>';

        DoCode = '<%= HttpUtility.JavaScriptStringEncode(Request("DoCode")) %>';

            $(document).ready(function () {
                DoCode = '<%= HttpUtility.JavaScriptStringEncode(Request("DoCode")) %>';
                parent.WaitProcGIF();
                $("#UpdateProgress1").css("display", "none");
            });

    </script>

</head>
<body>
    <form id="form1" runat="server">
    <asp:ScriptManager ID="script1" runat="server">
    </asp:ScriptManager>
   
          <asp:UpdateProgress ID="UpdateProgress1" AssociatedUpdatePanelID="updMessage" runat="server">
        <ProgressTemplate>
                <div class="divLoadStatus">
                    Processing.. Please Wait...</div>
            </ProgressTemplate>
    </asp:UpdateProgress>  
    <asp:UpdatePanel ID="updMessage" runat="server">
        <ContentTemplate>
            <input type="hidden" id="hdnMode" runat="server" />
               <div id="SummaryDiv" style="height: 537px;width:99.3%; padding:3px;margin-top: 3px" >
                       <div id="divrepeater" runat="server" style="height: 100%;color:black;overflow:auto;  box-sizing: border-box;">
            <asp:Repeater ID="RptDiagnosis" runat="server">
                    <HeaderTemplate>
                    <table>
                    </HeaderTemplate>
                    <ItemTemplate>
                    <tr>
                        <td>
                            <%# Convert.ToString(Container.ItemIndex + 1) %>
                        </td>
                        <td>
                            <div>
                                <%# HttpUtility.HtmlEncode(Convert.ToString(Container.DataItem("DiagnosisName"))) %>
                            </div>
                            <input type="hidden" id="hiDiagName" runat="server" value='<%# Convert.ToString(Container.DataItem("DiagnosisName")) %>' />
                        </td>
                        <td>
                            <%# HttpUtility.HtmlEncode(Convert.ToString(Container.DataItem("DiagnosisCode"))) %>
                            <input type="hidden" id="hidDiagCode" runat="server" value='<%# Convert.ToString(Container.DataItem("DiagnosisCode")) %>' />
                            <input type="hidden" id="hidDiagVersion" runat="server" value='<%# Convert.ToString(Container.DataItem("DiagnosisVersion")) %>' />
                        </td>
                        <td style="width: 10%;">
                            <asp:DropDownList ID="cmbDiagLevel" runat="server" Style="width: 98%;"
                                Enabled="false">
                                <asp:ListItem Value="1" Text="Principal"></asp:ListItem>
                                <asp:ListItem Value="2" Text="Secondary"></asp:ListItem>
                            </asp:DropDownList>
                        </td>
                        <td style="width: 10%;">
                            <asp:DropDownList ID="cmbDiagType" runat="server" Style="width: 98%;"
                                Enabled="false">
                                <asp:ListItem Value="1" Text="Provisional"></asp:ListItem>
                                <asp:ListItem Value="2" Text="Final"></asp:ListItem>
                            </asp:DropDownList>
                        </td>
                        <td></td>
                         <td style="text-align:center">
                            <input type="hidden" id="hidItemSlno" runat="server" value='<%# Convert.ToString(Container.ItemIndex + 1) %>' />
                            <input type="hidden" id="hidSrcode" runat="server" value='<%# Convert.ToString(Container.DataItem("SrCode")) %>' />
                            <input type="hidden" id="hidDiagRemoved" runat="server" value='<%# Convert.ToString(Container.DataItem("Removed")) %>' />
                            <input type="hidden" id="HidSur_slno" runat="server" value='<%# Convert.ToString(Container.DataItem("Sur_slno")) %>' />
                            <asp:ImageButton ID="imgbtnedit" runat="server" ImageUrl="../Img/Edit.png"
                                Style="padding: 2px; cursor: pointer;
                                margin-top: 0px;" CommandArgument='<%# Convert.ToString(Container.ItemIndex + 1) %>'
                                CommandName="EditDiagnosis" CssClass="NewButton" ToolTip="Edit Item" />
                          </td>
                         <td style="text-align:center">
                            <asp:ImageButton ID="imgDiagDelete" runat="server" ImageUrl="../Img/Clear.png"
                                Style="padding: 2px; cursor: pointer;
                                margin-top: 0px;" CommandArgument='<%# Convert.ToString(Container.ItemIndex + 1) %>'
                                CommandName="DeleteDiagnosis" CssClass="NewButton" ToolTip="Delete Item" />
                        </td>
                    </tr>
                </ItemTemplate>
                    <FooterTemplate>
                    <tr>
                        <td>
                        </td>
                        <td>
                            <input type="text" style="width: 90%;" id="txtdiagname" runat="server" class="Mandatory" />
                        </td>
                        <td>
                            <input type="text" id="txticdcode" runat="server" style="width: 90%;" class="Mandatory" />
                            <input type="hidden" id="hidDiagCode" runat="server" />
                            <input type="hidden" id="hidDiagVersion" runat="server" />
                        </td>
                        <td>
                            <asp:DropDownList ID="cmbDiagLevel" runat="server" Style="width: 95%;">
                                <asp:ListItem Value="1" Text="Principal"></asp:ListItem>
                                <asp:ListItem Value="2" Text="Secondary"></asp:ListItem>
                            </asp:DropDownList>
                        </td>
                        <td>
                            <asp:DropDownList ID="cmbDiagType" runat="server" Style="width: 95%;">
                                <asp:ListItem Value="1" Text="Provisional"></asp:ListItem>
                                <asp:ListItem Value="2" Text="Final"></asp:ListItem>
                            </asp:DropDownList>
                        </td><td></td>
                      <td style="text-align:center">
                            <input type="hidden" id="hidfooterItemSlno" runat="server" />
                            <asp:ImageButton ID="imgDiagAdd" runat="server" ImageUrl="../Img/OK.png"
                                Style="padding: 2px; cursor: pointer; margin-top: 0px;" CommandName="AddDiagnosis"
                                CssClass="NewButton" ToolTip="Add Item" />
                              </td>
                          <td style="text-align:center">
                           
                        </td>
                    </tr>
                    </table>
                </FooterTemplate>
                </asp:Repeater>
                           </div>
         </div>
            <input type="button" id="btnclose" runat="server" style="float: right;margin-right:2%;padding:5px;" value="Close[Alt+O]"
            title="Click Here To Close Window" class="NewButton BtnStyle" />
               <input type="button" id="btnSave" runat="server" style="float: right;margin-right:10px;padding:5px; width: 48px;" value="Save" title="Save"
            class="NewButton BtnStyle" />
        </ContentTemplate>
    </asp:UpdatePanel>
    </form>
</body>
</html>
