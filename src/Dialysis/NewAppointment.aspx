<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="NewAppointment.aspx.vb" Inherits="NewAppointmentPage" %>

<html>
<head>
    <script src="../Jscript/Dialysis/NewAppointment.js" type="text/javascript"></script>
    <script src="../Scripts Infragistics/jquery-1.4.2.js" type="text/javascript"></script>
    <script src="../Scripts Infragistics/jquery-ui.js" type="text/javascript"></script>
    <link href="../Scripts Infragistics/jquery-ui.css" rel="stylesheet" />
    <script src="../Windows Services/js/jquery.timepicker.js" type="text/javascript"></script>
    <link href="../Windows Services/js/jquery.timepicker.css" rel="stylesheet" />
    <style type="text/css">
        input#btnSearchPatient, input#btnClearPatient
        {
            float: right;
            margin-top: 3px;
            font-family: verdana;
            cursor: pointer;
            margin-right: 12px;
            height: 24px;
            background-color: Transparent;
            background-repeat: no-repeat;
            border: none;
            outline: none;
            text-align: right;
        }
        .myPatientclass .ui-datepicker-prev, .myPatientclass .ui-datepicker-next, .myPatientclass .ui-datepicker-calendar thead
        {
            display: none;
        }
        
        #ChkEmergency
        {
            margin-top: -2px;
        }
        .Label
        {
            font-weight: bold;
            margin-top: 12px;
            margin-left: 6px;
            margin-right: 0px;
            box-sizing: border-box;
            color: cornflowerblue;
            padding-left: 0px;
            padding-right: 13px;
            width: 100%;
            text-align: left;
            line-height: normal;
        }
        table, .SmallValues
        {
            margin: 0px auto;
            font-family: verdana;
            font-size: 11px;
        }
        h1
        {
            margin: 0px auto;
            font-family: verdana;
            font-size: 11px;
        }
        .SmallValues
        {
            padding-left: 3px;
            padding-right: 3px;
        }
        
        .label
        {
            margin: 0px auto;
        }
        .AppStatus
        {
            margin-bottom: 10px;
            padding-left: 5px;
            height: 18px;
            line-height: 18px;
        }
    </style>
    <script language="javascript" type="text/javascript">
        var google = {};
    </script>
    <title>Schedule</title>
</head>
<body>
    <form id="NewAppointment" name="NewAppointment" runat="server">
            <asp:ScriptManager ID="ScriptManager2" AsyncPostBackTimeout="360000" runat="server">
            </asp:ScriptManager>
            <div id="AppLeftDiv" style="box-sizing: border-box; width: 78%; height:95%;">
                <asp:UpdatePanel ID="UpdatePanel1" runat="server">
                    <ContentTemplate>
                        <div id="AppSearch" runat="server" style="min-height: 57px">
                            <input id="txtSearchPatientID" runat="server" type="text" name="txtPatientID" onkeypress="return ValidAlphabet(event);"
                                maxlength="10" placeholder="Patient ID" class="AppSearchText EnableSelection" style="width: 20%" />
                            <input id="txtSearchFullName" runat="server" type="text" onkeypress="return ValidAlphabet(event);"
                                maxlength="40" placeholder="Patient Name" class="AppSearchText" style="width: 30%; margin-top: 3px;" />
                            <input id="txtSearchGender" runat="server" type="text" onkeypress="return ValidAlphabet(event);"
                                placeholder="M/F" class="AppSearchText" maxlength="1" style="width: 5%; margin-top: 3px; text-transform: uppercase;" />
                            <input id="txtSearchDOB" runat="server" type="text" maxlength="10" placeholder="DOB [dd/mm/yyyy]"
                                class="AppSearchText" style="width: 20%; margin-top: 3px;" />
                            
                            <br />
                            <input id="txtSearchMobile" runat="server" type="text" placeholder="Mobile" class="AppSearchText"
                                maxlength="20" style="width: 20%; margin-top: 3px;" />
                            <button type="submit" id="btnSearch" runat="server" class="NewButton" title="Click to search"
                                style="float: right; margin-top: -23px; width: 100px;">
                                Search</button>
                            <button type="button" id="btnClear" runat="server" title="Click to clear search"
                                class="NewButton" style="right: 10px; position: absolute; padding: 2px 10px 2px 10px; width: 100px; /*height: 20px; */ margin-top: 10px;">
                                Clear Search
                            </button>
                        </div>
                        <div class="cssNoContent" id="infodiv" style="/*margin-top: 59px;*/ display: none;margin-top:37px;">
                            No Visit Found !
                        </div>
                        <input type="hidden" id="hdnVisitSlNo" runat="server" />
                        <div id="divConfirmAppDuplication" style="display: none;">
                            <b>Patient already have an appointment for the same day on </b>
                            <label id="lblMachine" runat="server" />
                            <b>. Do you want to continue?</b>
                        </div>
                    </ContentTemplate>
                </asp:UpdatePanel>
                <asp:UpdateProgress ID="divLoadMessage" runat="server">
                    <ProgressTemplate>
                        <div class="divNormalMessage" style="width: 40%; margin-left: 33%;">
                            Processing.. Please Wait...
                        </div>
                    </ProgressTemplate>
                </asp:UpdateProgress>
                <div id="divMessage" class="divNormalMessage" style="display: none">
                </div>
                <div id="divPatientMessage" class="divNormalMessage" style="display: none">
                    <div id="divPMessage"></div>
                    <input type="button" id="btnMsgOK" value="OK" onclick="$('#divPatientMessage').hide();" />
                    <input type="button" id="btnMsgClose" value="Close" onclick="$('#divPatientMessage').hide();" />
                </div>


                <input type="button" id="btnConfirmAppDuplication" runat="server" style="display: none;" />


                <asp:UpdatePanel ID="UpdatePanel2" runat="server">
                    <ContentTemplate>
                        <div id="SearchListDiv" runat="server">
                            <div id="divPatientGrid" style="overflow: auto; width: 100%; /*height: 405px; */ padding: 0px; height: 304px;">
                                <!--border:1px solid rgb(185, 181, 181)-->
                                <asp:GridView runat="server" ID="grdDialList" ApplyStyleSheetSkin="true" CssClass="grdDetails"
                                    Width="100%" AutoGenerateColumns="False" BorderStyle="None" CellSpacing="1" AllowPaging="true"
                                    PageSize="6">
                                    <AlternatingRowStyle CssClass="grdAltItemStyle DocRow" />
                                    <RowStyle CssClass="grdItemStyle DocRow" />
                                    <HeaderStyle CssClass="grdHeader" />
                                    <PagerSettings Mode="NumericFirstLast" FirstPageText="First" NextPageText="Next"
                                        PreviousPageText="Prev." LastPageText="Last"></PagerSettings>
                                    <PagerStyle CssClass="pgr"></PagerStyle>
                                    <Columns>
                                        <asp:TemplateField>
                                            <ItemTemplate>
                                                

                                                <asp:ImageButton runat="server" ID="imgEdit" ToolTip="Select"
                                                    ImageUrl="../img/Select.png" Style="border: none;" Width="12px" Height="12px" CommandName="SelectItem"
                                                    CommandArgument='<%# Convert.ToString(DataBinder.Eval(Container, "DataItem.DV_SLNO"), Globalization.CultureInfo.CurrentCulture) %>' />

                                            </ItemTemplate>
                                            <HeaderStyle Width="12px" />
                                            <ItemStyle HorizontalAlign="Right" />
                                        </asp:TemplateField>
                                        <asp:TemplateField HeaderText="Sl#">
                                            <ItemTemplate>
                                                <asp:Label ID="lblSlno" runat="server" Text='<%# Convert.ToString(Container.DataItemIndex + 1, System.Globalization.CultureInfo.CurrentCulture) %>'
                                                    Width="15px">
                                                </asp:Label>
                                            </ItemTemplate>
                                            <HeaderStyle HorizontalAlign="Left" />
                                            <ItemStyle HorizontalAlign="Left" />
                                        </asp:TemplateField>
                                        <asp:BoundField DataField="PT_NO" HeaderText="Patient ID" ItemStyle-CssClass="EnableSelection" HeaderStyle-HorizontalAlign="Left" ItemStyle-HorizontalAlign="Left"></asp:BoundField>
                                        <asp:BoundField DataField="DV_SLNO" HeaderText="Visit#" ItemStyle-CssClass="EnableSelection" HeaderStyle-HorizontalAlign="Left" ItemStyle-HorizontalAlign="Left"></asp:BoundField>
                                        <asp:BoundField DataField="PTC_PTNAME" HeaderText=" Name" ItemStyle-Wrap="True" HeaderStyle-HorizontalAlign="Left"
                                            ItemStyle-HorizontalAlign="Left"></asp:BoundField>
                                        <asp:BoundField DataField="PTC_SEX" HeaderText="Gender" HeaderStyle-HorizontalAlign="Center" ItemStyle-HorizontalAlign="Center">
                                        </asp:BoundField>
                                        <asp:BoundField DataField="DOC_NAME" HeaderText="Doctor" ItemStyle-Wrap="False" HeaderStyle-HorizontalAlign="Left"
                                            ItemStyle-HorizontalAlign="Left"></asp:BoundField>
                                        <asp:BoundField DataField="DSC_DESC" HeaderText="Session" HeaderStyle-HorizontalAlign="Left"
                                            ItemStyle-HorizontalAlign="Left"></asp:BoundField>
                                        <asp:BoundField DataField="PTD_DOB" HeaderText="DOB" DataFormatString="{0:dd/MM/yyyy}" HeaderStyle-HorizontalAlign="Left" ItemStyle-HorizontalAlign="Left"></asp:BoundField>
                                        <asp:BoundField DataField="PTC_MOBILE" HeaderText="Mobile" HeaderStyle-HorizontalAlign="Left" ItemStyle-HorizontalAlign="Left"></asp:BoundField>
                                        <asp:TemplateField HeaderText="App. Booking" HeaderStyle-Width="10px">
                                            <ItemTemplate>
                                                <asp:Label ID="lblAppStatus" runat="server" Text='<%# Convert.ToString(Eval("APCONFIRM"), System.Globalization.CultureInfo.CurrentCulture) %>'>
                                                </asp:Label>

                                            </ItemTemplate>
                                            <HeaderStyle HorizontalAlign="Left" />
                                            <ItemStyle HorizontalAlign="Left" />
                                        </asp:TemplateField>
                                    </Columns>
                                </asp:GridView>
                            </div>
                        </div>

                        <div id="AppContentDiv" runat="server">
                            <p>
                                &nbsp;
                            </p>
                            <h1 id="lblPatientID" runat="server" visible="false" class="AppStatus EnableSelection" style="padding-left: 15px; /*margin-top: 10px;*/ width: 100%; box-sizing: border-box; margin-left: 0px;margin-top:-9px">
                            </h1>
                            <input type="hidden" id="Hid_DV_SLNO" runat="server" />
                            <table width="100%">
                                <tr>
                                    <td>
                                        <asp:DropDownList ID="cmbSalutation" runat="server" ApplyStyleSheetSkin="true" name="cmbSalutation" size="1" CssClass="Mandatory"></asp:DropDownList>
                                                    <label id="lblPatientType" runat="server" title="Patient Type" style="color: #FA8506; font-size: 12px; font-weight: bold; text-align: right;">
                                                    </label>
                                    </td>
                                    <td>
                                        <input id="txtFirstName" runat="server" type="text" onkeypress="return ValidAlphabet(event);"
                                            placeholder="Patient Name" maxlength="40" class="AppSearchText Mandatory" style="width: 97.5%" />
                                    </td>
                                    <td>
                                        <input id="txtMobile" runat="server" type="text" onkeypress="return numPlusOnly(event);"
                                            placeholder="Mobile" maxlength="25" class="AppSearchText Mandatory" style="width: 97.5%" />
                                    </td>
                                    <td>
                                        <input id="txtEmail" runat="server" type="text" onkeypress="return ValidAlphabet(event);"
                                            maxlength="70" placeholder="E-mail" class="AppSearchText" style="width: 97.7%" />
                                    </td>
                                    <td>
                                        <input id="chkreference" runat="server" type="checkbox" onclick="ChangeDisable(this);" />
                                    </td>
                                    <td>
                                        <asp:DropDownList ID="cmbRefDoctor" runat="server" ApplyStyleSheetSkin="true" Style="/*color: #FA8506; */ font-weight: bold; width: 100%;"
                                            name="cmbRefDoctor" size="1" disabled="disabled">
                                        </asp:DropDownList>
                                    </td>
                                    <td>
                                        <asp:DropDownList ID="cmbRefHospital" runat="server" ApplyStyleSheetSkin="true" Style="/*color: #FA8506; */ font-weight: bold; width: 100%;"
                                            name="cmbRefHospital" size="1" disabled="disabled">
                                        </asp:DropDownList>
                                    </td>
                                    <td>
                                        <input id="chkConfirm" runat="server" type="checkbox" onclick="ShowRemarksPopup(this);" />
                                    </td>
                                    <td style="width: 123px">
                                        <textarea id="txtconfirmationremarks" runat="server" rows="3" class="AppSearchText"
                                            onkeypress="return ValidAlphabet(event);" style="width: 97.7%; resize: none;height:24px;" maxlength="80" placeholder=""></textarea>
                                    </td>
                                    <td>
                                        <input id="ChkEmergency" runat="server" type="checkbox" />
                                    </td>
                                    <td>
                                        <input id="txtDOB" runat="server" type="text" readonly="readonly" placeholder="DD/MM/YYYY"
                                            maxlength="10" class="NewText Mandatory " style="width: 70px" />
                                    </td>
                                    <td>
                                        <input id="txtAgeYears" runat="server" type="text" onkeypress="return NumbersOnly(event);"
                                            readonly="readonly" autocomplete="off" placeholder="YY" maxlength="3" class="AppSearchText"
                                            style="width: 25px; padding-left: 3px;" />
                                    </td>
                                    <td>
                                        <input id="txtAgeMonths" runat="server" type="text" onkeypress="return NumbersOnly(event);"
                                            readonly="readonly" autocomplete="off" placeholder="MM" maxlength="2" class="AppSearchText"
                                            style="width: 25px; padding-left: 3px;" />
                                    </td>
                                    <td>
                                        <input id="txtAgeDays" runat="server" type="text" onkeypress="return NumbersOnly(event);"
                                            readonly="readonly" autocomplete="off" placeholder="DD" maxlength="2" class="AppSearchText"
                                            style="width: 25px; padding-left: 3px;" />
                                    </td>
                                    <td>
                                        <asp:DropDownList ID="DdlGender" runat="server" ApplyStyleSheetSkin="true">
                                            <asp:ListItem Text="--Select--"></asp:ListItem>
                                            <asp:ListItem Text="Male" Value="M"></asp:ListItem>
                                            <asp:ListItem Text="Female" Value="F"></asp:ListItem>
                                            <asp:ListItem Text="Others" Value="O"></asp:ListItem>
                                        </asp:DropDownList>
                                    </td>
                                    <td>
                                        <textarea id="txtAddress" runat="server" rows="3" class="AppSearchText" onkeypress="return ValidAlphabet(event);"
                                            style="width: 100%" maxlength="80" placeholder=""></textarea>
                                    </td>
                                    <td>
                                        <textarea id="txtRemarks" runat="server" rows="2" class="AppSearchText" onkeypress="return ValidAlphabet(event);"
                                            style="width: 100%; resize: none;" maxlength="75" placeholder=""></textarea>
                                    </td>
                                    <td>
                                        <input type="hidden" id="txtPatientId" runat="server" />
                                        <input type="hidden" id="txtArrived" runat="server" />
                                        <input type="hidden" id="hdnMode" runat="server" />
                                        <span id="spnupdcont" runat="server" visible="false">
                                            <input type="checkbox" runat="server" id="chkupdcontact" style="vertical-align: middle; font-size: 10px;" /><label style="vertical-align: middle;" for="chkupdcontact">
                                                Update Contact
                                            </label>
                                        </span>
                                        <button type="submit" id="btnSaveAppointment" runat="server" class="NewButton" title="Click to save appointment"
                                            style="float: none; /*width: 70px;*/ margin-left: 5px;width:83px" accesskey="S">
                                            Save [Alt+S]</button>
                                    </td>
                                </tr>
                            </table>
                        </div>

                        
                        <div id="AppHistoryDiv" runat="server" style="width: 98%; /*height: 114px;*/ padding: 5px;box-sizing:border-box; height: 106px;" visible="false">
                            <div>
                                <asp:GridView runat="server" ID="AppHistoryGrid" ApplyStyleSheetSkin="true" CssClass="grdDetails2" AutoGenerateColumns="False" BorderStyle="None" CellSpacing="1" AllowPaging="false"
                                    PageSize="10">
                                    <AlternatingRowStyle CssClass="grdAltItemStyle DocRow" />
                                    <RowStyle CssClass="grdItemStyle DocRow" />
                                    <HeaderStyle CssClass="grdHeader" />
                                    <PagerSettings Mode="NumericFirstLast" FirstPageText="First" NextPageText="Next"
                                        PreviousPageText="Prev." LastPageText="Last"></PagerSettings>
                                    <PagerStyle CssClass="pgr"></PagerStyle>
                                    <Columns>
                                        <asp:BoundField DataField="PTD_DATETIME" DataFormatString="{0:dd/MM/yyyy hh:mm:ss tt}"
                                            HeaderText="Appointment Date" HeaderStyle-HorizontalAlign="Left" ItemStyle-HorizontalAlign="Left"></asp:BoundField>

                                        <asp:BoundField DataField="DOC_NAME" HeaderText="Equipment Name" HeaderStyle-HorizontalAlign="Left"
                                            ItemStyle-HorizontalAlign="Left"></asp:BoundField>

                                        <asp:BoundField DataField="STATUS" HeaderText="Current Status" HeaderStyle-HorizontalAlign="Left"
                                            ItemStyle-HorizontalAlign="Left"></asp:BoundField>
                                        <asp:BoundField DataField="val" HeaderText="ReturnValue" HeaderStyle-HorizontalAlign="Left"
                                            ItemStyle-HorizontalAlign="Left" Visible="false"></asp:BoundField>
                                        <asp:BoundField DataField="AppStatus" HeaderText="Status" HeaderStyle-HorizontalAlign="Left"
                                            ItemStyle-HorizontalAlign="Left"></asp:BoundField>
                                    </Columns>
                                </asp:GridView>
                            </div>
                        </div>
                    </ContentTemplate>
                    <Triggers>
                        <asp:AsyncPostBackTrigger ControlID="btnSearch" EventName="ServerClick" />
                        <asp:AsyncPostBackTrigger ControlID="btnClear" EventName="ServerClick" />
                    </Triggers>
                </asp:UpdatePanel>
            </div>
            <input type="hidden" id="hidmonthage" runat="server" />
            <input type="hidden" id="hiddayage" runat="server" />
            <input type="hidden" id="hidyearage" runat="server" />
            <input type="hidden" id="hiddob" runat="server" />
            <input type="hidden" id="hidSex" runat="server" />
            <input type="hidden" id="hidoldtotime" runat="server" />
            <div id="AppRightDiv" runat="server" style="box-sizing: border-box; height: 95%;">
                <h1 class="AppStatus" style="margin-top: 0px;">Slot Details</h1>
                <h1 class="Label">Appointment on</h1>
                <h1 id="lblAppDate" runat="server" class="SmallValues">18 Feb 2013</h1>
                <h1 id="lblAppStartTimeCaption" runat="server" class="Label">Start on
                </h1>
                <h1 id="lblAppStartTime" runat="server" class="SmallValues">09:30</h1>
                <h1 id="lblAppEndTimeCaption" runat="server" class="Label">End at</h1>
                <asp:UpdatePanel ID="UpdatePanel3" runat="server">
                    <ContentTemplate>
                        <asp:DropDownList ID="cmbSlotTimeTo" runat="server" Style="margin-left: 10px; margin-top: 1px; color: #3A9EEC; font-weight: bold"
                            ApplyStyleSheetSkin="true" name="cmbSlotTimeTo" size="1" AutoPostBack="true">
                        </asp:DropDownList>
                        <h1 id="lblStotDurCaption" runat="server" class="Label">Slot Duration</h1>
                        <h1 id="lblAppDuration" runat="server" class="SmallValues">(15 Mintues)</h1>
                        <h1 class="Label">Appointment for</h1>
                        <h1 id="lblMachineName" runat="server" class="SmallValues">Machine Name</h1>
                        <h1 id="lblMachineType" runat="server" class="SmallValues">MachineType</h1>
                        <h1 id="lblAE" runat="server" class="SmallValues" visible="false"></h1>
                        <input type="hidden" id="hdnMachineCode" runat="server" value="" />
                        <input type="hidden" id="hdnEqTypeCode" runat="server" value="" />
                    </ContentTemplate>
                    <Triggers>
                        <asp:AsyncPostBackTrigger ControlID="cmbSlotTimeTo" EventName="SelectedIndexChanged" />
                    </Triggers>
                </asp:UpdatePanel>
        
            </div>
        </form>
</body>
</html>
