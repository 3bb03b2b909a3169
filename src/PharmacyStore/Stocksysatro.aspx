<%@ Page Language="VB" AutoEventWireup="false" Inherits="PharmacyStore_Stockmediware" EnableEventValidation="false" %>

<!DOCTYPE html>
<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
    <title></title>
    <link rel="shortcut icon" href="../Img/favicon.ico" />
    <link href="../css/EMRStyle.css" rel='stylesheet' type='text/css' />
    <link href="../css/EMRPatientRecord.css" rel="stylesheet" type="text/css" />
    <link href="../CSS/NSStyle.css" rel="stylesheet" type="text/css" />
    <link href="css/CommonStyles.css" rel="stylesheet" type="text/css" />
    <link href="../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css" rel="stylesheet" />
    <link href="../CSS/jquery-DT-pagination.css" rel="stylesheet" type="text/css" />
    <link href="../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css" rel="stylesheet" />
    <script type="text/javascript" src="../jqueryui/js/jquery.min.js"></script>
    <script type="text/javascript" src="../jqueryui/js/idle-timer.min.js"></script>
    <script type="text/javascript" src="../jqueryui/js/date.js"></script>
    <link href="../CSS/bluestyle.css" rel="stylesheet" type="text/css" />
    <link href='../CSS/StyleForms.css' type='text/css' rel='stylesheet' />
    <link href="../jqueryui/css/ClockStyle.css" rel="stylesheet" type="text/css" />
    <script src="../jqueryui/js/Clock_Plug_in.min.js" type="text/javascript"></script>
    <link href="../jqueryui/css/listbox.css" rel="stylesheet" />
    <script src="../jqueryui/js/DateTimePicker.min.js" type="text/javascript"></script>
    <script src="../jqueryui/js/SweetAlert.min.js" type="text/javascript"></script>
    <script src="../Purchase/js/Stocksysatro.js?v=4" type="text/javascript"></script>
    <script type="text/javascript">
        $(document).ready(function () {
            $('#txtFrmDate').val('<%= System.DateTime.Today.ToString("dd MMM yyyy") %>');

            $('#txtSelectedDate').val('<%= System.DateTime.Today.ToString("dd/MM/yyyy") %>');
            $('#UpdatePanel2').val('<%= Session("StoreCounter") %>');
        });
    </script>
</head>
<body>
    <form id="form1" runat="server">
    <div>
        <asp:ScriptManager ID="ScriptManager1" runat="server">
        </asp:ScriptManager>
        <asp:UpdateProgress ID="divLoadMessage" runat="server">
            <ProgressTemplate>
                <div class="divNormalMessage" style="margin-top: 5%; position: absolute; width: 87%;
                    margin-left: 6%;">
                    Processing.. Please Wait...
                </div>
            </ProgressTemplate>
        </asp:UpdateProgress>
        <div id="divLoadStatus" class="divLoadStatus" style="display: none">
        </div>
        <asp:UpdatePanel ID="UpdatePanel2" runat="server">
            <ContentTemplate>
                <input runat="server" id="btnCounterChange" style="display: none;" />
                <div id="DivSerach" runat="server" style="display: none;">
                    <span id="Span1" runat="server" class="UserName" style="cursor: default; margin-left: 10px;
                        padding-right: 25px;">From</span>
                    <input type="text" onclick="javascript: NewCal('DoctorContentPlaceHolder_txtFrmDate', 'ddmmyyyy')"
                        readonly style="width: 7%;" runat="server" id="txtFrmDate" />
                    <span id="Span2" runat="server" class="UserName" style="cursor: default; margin-left: 10px;
                        padding-right: 25px;">To</span>
                    <input type="text" onclick="javascript: NewCal('DoctorContentPlaceHolder_txtToDate', 'ddmmyyyy')"
                        readonly style="width: 7%;" runat="server" id="txtToDate" />
                    <input runat="server" id="btnShow" class="NewButton" tabindex="3" type="button" value="Show" />
                </div>
                <div>
                    <div>
                        <input type="text" id="txtItemSearch" runat="server" placeholder="Search Item" />
                        <input type="hidden" id="hdnItemcode" runat="server" />
                    </div>
                    <div class="divContent" id="dxdiv" style="overflow-y: auto;">
                        <div id="DivContainer" style="width: 100%;">
                            <div id="divPatientdet">
                            </div>
                            <div id="divDeals">
                            </div>
                            <div id="infodiv" runat="server" class="cssNoContent">
                                No Data Found</div>
                            <div id="divRpt" runat="server" class="LGBorder" style="width: 40%; float: left;
                                height: 480px; overflow-y: scroll;">
                                <asp:Repeater ID="rptReturns" Visible="true" runat="server">
                                    <HeaderTemplate>
                                        <table cellspacing="0" id="tblPharmacyItems" width="100%" class="">
                                            <thead>
                                                <tr>
                                                    <th scope="col" style="width: 6%;">
                                                        #
                                                    </th>
                                                    <th scope="col" style="width: 8%;">
                                                        Ref.No
                                                    </th>
                                                    <th scope="col" style="width: 15%;">
                                                        Date
                                                    </th>
                                                    <th scope="col" style="width: 22%;">
                                                        User
                                                    </th>
                                                    <th scope="col">
                                                        <input type="checkbox" runat="server" id="chkAll" onclick="CheckAll(this);" />
                                                    </th>
                                                </tr>
                                            </thead>
                                            <tbody>
                                    </HeaderTemplate>
                                    <ItemTemplate>
                                        <tr class="TableData">
                                            <td style="width: 6%;">
                                                <%# Container.ItemIndex + 1 %>
                                            </td>
                                            <td style="width: 8%;">
                                                <%# TrimString(Container.DataItem("INVNREF_NO"))%>
                                                <input type="hidden" runat="server" id="hidrefno" value='<%# TrimString(Container.DataItem("INVNREF_NO"))%>' />
                                            </td>
                                            <td style="width: 15%;">
                                                <%# New GenFunction().GetDateString(CDate(Container.DataItem("INVDREF_DATE")), "dd/MM/yyyy")%>
                                            </td>
                                            <td style="width: 22%;">
                                                <%# TrimString(Container.DataItem("CRETURN_BY"))%>
                                            </td>
                                            <td>
                                                <input type="checkbox" runat="server" id="chkItems" onclick="GetCheckedItems(this);" />
                                                <input type="hidden" runat="server" id="hidSlno" value='<%# TrimString(Container.DataItem("INVCFIN_YEAR"))%>' />
                                                <input type="hidden" runat="server" id="hidADecimalval" value='<%# TrimString(Container.DataItem("INVNVALUE"))%>' />
                                            </td>
                                        </tr>
                                    </ItemTemplate>
                                    <FooterTemplate>
                                        </table>
                                    </FooterTemplate>
                                </asp:Repeater>
                            </div>
                            <div id="divRightDetails" runat="server" class="LGBorder" style="width: 58%; float: left;
                                margin-left: 1%; overflow-y: scroll; height: 100%;">
                                <div id="LoadDiv" runat="server" style="width: 480px; height: 300px;" visible="false">
                                    <div id="divPageLoad" style="display: block;">
                                    </div>
                                </div>
                                <div>
                                    <asp:PlaceHolder ID="plhreturns" runat="server"></asp:PlaceHolder>
                                </div>
                            </div>
                        </div>
                    </div>
                </div>
                <div id="divFooterTools" runat="server" class="LGBorder" style="position: fixed;
                    bottom: 0px; background-color: #f1f1f1; width: 100%; padding: 10px; text-align: right;
                    box-sizing: border-box;">
                    <input type="button" style="width: 80px; height: 30px;" id="btnSave" runat="server" class="NewButton"
                        accesskey="s" value="Save [Alt+S]" />
                </div>
                <input type="submit" value="text" id="btndummy" runat="server" style="display: none;" />
                <input type="hidden" id="hidSlno" runat="server" />
                <input type="hidden" id="hidrefno" runat="server" />
                <input type="hidden" id="hidADecimalval" runat="server" />
            </ContentTemplate>
        </asp:UpdatePanel>
        <input type="hidden" id="hdnChkIsChecked" runat="server" />
    </div>
    </form>
</body>
</html>
