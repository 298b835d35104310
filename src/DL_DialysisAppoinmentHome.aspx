<%@ Page Language="VB" AutoEventWireup="false" Inherits="DL_DialysisAppoinmentHome" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Dialysis Appointments</title>
    <script src="../node_modules/jquery/dist/jquery.min.js"></script>
    <style>
        body { font: 13px sans-serif; margin: 8px; }
        #divLeft { float: left; width: 210px; }
        #divRight { float: right; width: 190px; }
        #divMain { margin: 0 200px 0 220px; }
        .divDocOuter { float: left; box-sizing: border-box; padding: 0 2px; }
        .DoctorHead { background: #35607a; color: #fff; font-weight: bold; padding: 5px 4px; white-space: nowrap; overflow: hidden; }
        .WCPer { height: 13px; padding: 6px 4px; margin-top: 2px; overflow: hidden; white-space: nowrap; }
        .gray { background: #ececec; }
        .app { background: #bfe3bf; }
        .appblock { background: #f3c0c0; }
        .blue { background: #c4d9f2; }
        .WCPer img { height: 12px; }
        .IOButtonLeft { display: inline; font-weight: bold; }
        #divRight h1 { font-size: 13px; margin: 2px 0; }
        #divRight .AppStatus { font-size: 15px; margin-bottom: 6px; }
        #divRight .Values { font-size: 18px; margin-bottom: 8px; }
    </style>
    <script>
        var nPage = 0;
        function LoadView() {
            var sMachines = $('.chkMachine:checked').map(function () { return this.value; }).get().join(',');
            PageMethods.FillMachineSchedule({ Date: $('#txtSelectedDate').val(), Machines: sMachines, Page: String(nPage), DisplayCount: '7' }, function (r) {
                $('#divMain').html(r ? r.MainData : 'No Schedule');
                $('#divRight').html(r ? r.RightData : '');
                if ($('#txtCurDate').length) $('#txtDate').val($('#txtCurDate').val());
            });
        }
        $(document).on('click', '#chkSelectAllMachines', function () { $('.chkMachine').prop('checked', this.checked); });
        $(document).on('click', '.chkMachine', function () { nPage = 0; LoadView(); });
        $(document).on('change', '#txtDate', function () { $('#txtSelectedDate').val(this.value); nPage = 0; LoadView(); });
        $(document).on('click', '#btnPrev', function () { if (nPage > 0) { nPage--; LoadView(); } });
        $(document).on('click', '#btnNext', function () { if (nPage < +$('#txtPageCount').val()) { nPage++; LoadView(); } });
    </script>
</head>
<body>
    <form id="form1" runat="server" onsubmit="return false;">
        <asp:ScriptManager ID="ScriptManager1" runat="server" EnablePageMethods="true" />
        <input type="hidden" id="txtSelectedDate" runat="server" />
        <div id="divLeft">
            <p><label>Date <input type="text" id="txtDate" placeholder="dd/MM/yyyy" size="10" /></label></p>
            <asp:DataGrid ID="grdMachines" runat="server" AutoGenerateColumns="false">
                <Columns>
                    <asp:TemplateColumn>
                        <HeaderTemplate><input type="checkbox" id="chkSelectAllMachines" /></HeaderTemplate>
                        <ItemTemplate><input type="checkbox" class="chkMachine" value='<%# Eval("EQ_CODE") %>' /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:BoundColumn DataField="EQ_NAME" HeaderText="Machine" />
                </Columns>
            </asp:DataGrid>
            <p><input type="button" id="btnPrev" value="&lt; Previous" /> <input type="button" id="btnNext" value="Next &gt;" /></p>
        </div>
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <ContentTemplate>
                <div id="divRight"></div>
                <div id="divMain"></div>
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
