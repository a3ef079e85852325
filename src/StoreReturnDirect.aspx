<%@ Page Language="C#" AutoEventWireup="false" Inherits="PharmacyStore_StoreReturnDirect" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Store Return Direct</title>
    <link rel="stylesheet" href="node_modules/jquery-ui/dist/themes/base/jquery-ui.min.css" />
    <script src="node_modules/jquery/dist/jquery.min.js"></script>
    <script src="node_modules/jquery-ui/dist/jquery-ui.min.js"></script>
    <style>
        body { font-family: Arial, sans-serif; font-size: 13px; }
        .CommonTable { border-collapse: collapse; width: 100%; }
        .CommonTable th, .CommonTable td { border: 1px solid #bbb; padding: 3px; }
        .CommonTable tr[onclick] { cursor: pointer; }
        .selected { background: #dde8ff; }
        #divDisplay { display: none; padding: 6px; margin: 4px 0; border: 1px solid #999; }
        .Warning { background: #fff3cd; } .Error { background: #f8d7da; } .Info { background: #d4edda; }
        .imgCSS { width: 14px; height: 14px; }
    </style>
    <script>
        function ShowError(type, message) {
            $('#divDisplay').attr('class', type).text(type + ': ' + message).show();
        }
        function DecimalPlaceRounding() {
            var decimals = +$('#hidADecimal').val() || 0;
            $('#txtFooterRate, #txtFooterAmt').each(function () {
                if (this.value !== '') this.value = (+this.value).toFixed(decimals);
            });
        }
        function disableReqFromList() {
            $('#txtOutlet').prop('readonly', true);
        }
        function clickfirstrow() {
            $('#div_medIssueList tr.item:first').addClass('selected');
        }
        function NumOnly(e, decimals) {
            var key = e.which || e.keyCode;
            return key < 32 || (key >= 48 && key <= 57) || (key === 46 && decimals > 0);
        }
        function callPageMethod(name, args, done) {
            $.ajax({ type: 'POST', url: 'StoreReturnDirect.aspx/' + name, contentType: 'application/json; charset=utf-8',
                data: JSON.stringify(args), dataType: 'json', success: function (r) { done(r.d); } });
        }
        function openItemSearch() {
            if ($('#hidOutlet').val() === '') { ShowError('Warning', 'Please Select an Outlet'); return; }
            callPageMethod('BindFillItem', {}, function (html) {
                $('#ItemWiseSearch').html(html + '<input type="button" value="Search" onclick="searchItems()" /><div id="divItemList"></div>')
                    .dialog({ title: 'Items issued to the outlet', width: 850, modal: true });
            });
        }
        function searchItems() {
            callPageMethod('BindItem', { Oucode: $('#hidOutlet').val(), itemCode: $('#hidFooterItemCode').val(),
                dType: $('input[name=MainRad]:checked').val(), dayVal: +$('#txtValue').val() || 0 },
                function (html) { $('#divItemList').html(html); });
        }
        var footerFromRow = { txtFooterIssno: 'issue', txtFooterIssueDt: 'issudate', txtFooterBatchName: 'batchno', hidFooterBatchCode: 'batchno',
            hid_batch: 'batchno', txtFooterExpDate: 'exdate', hidFooterExpDate: 'exdate', hidfooterPQoh: 'issuqty', hidfooterbatchqty: 'issuqty',
            hdnbatchMandatory: 'batchrqd', hidfooterbatchrqd: 'batchrqd', hidfooterdoctype: 'doctype', hidfooterdocno: 'docno',
            hidfooteritcslno: 'itcslno', hidfootersucode: 'sucode', hidfooterdocdt: 'docdate', hidfooterprate: 'prate', hidfooterpurtype: 'purtype',
            hidfootermrptype: 'mrptype', hidfooteritnstrip: 'itnstrip', hidfooteritnbox: 'itnbox', hidfootertxcode: 'txcode', hidfooterbarcode: 'barcode' };
        function getItemDetails(row) {
            for (var id in footerFromRow) $('#' + id).val($(row).attr('data-' + footerFromRow[id]));
            $('#hidFooterItemCode').val($(row).find('#hiditemitcode').val());
            $('#txtFooterRate, #hidfootermrprate').val($(row).find('#hiditemmrprate').val());
            $('#txtFooterItemDesc').val($.trim($(row).children('td').eq(3).text()));
            FooterAmount();
            $('#ItemWiseSearch').dialog('close');
            $('#txtFooterQty').focus();
        }
        function FooterAmount() {
            var amount = (+$('#txtFooterQty').val() || 0) * (+$('#txtFooterRate').val() || 0);
            $('#txtFooterAmt').val(amount.toFixed(+$('#hidADecimal').val() || 0));
        }
        function closePage() {
            if (window.parent !== window && window.parent.$) window.parent.$('#CallingPageDiv').dialog('close');
            else window.close();
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:UpdateProgress ID="divLoadMessage" runat="server"><ProgressTemplate>Loading...</ProgressTemplate></asp:UpdateProgress>
        <input type="hidden" id="hdnDecimalQty" runat="server" />
        <input type="hidden" id="hdnStoreCode" runat="server" />
        <input type="hidden" id="hidMultiStatus" runat="server" />
        <input type="hidden" id="hidStockable" runat="server" />
        <input type="hidden" id="hdnStockable" runat="server" />
        <input type="hidden" id="hdnInveDecimal" runat="server" />
        <input type="hidden" id="hdnQtyDecimal" runat="server" />
        <input type="hidden" id="hidQtyDecimal" runat="server" />
        <input type="hidden" id="hidADecimal" runat="server" />
        <input type="hidden" id="hidInveDecimal" runat="server" />
        <input type="hidden" id="hdnAmountType" runat="server" />
        <input type="hidden" id="hdnMode" runat="server" />
        <input type="hidden" id="hdnSmcSlNo" runat="server" />
        <input type="hidden" id="hdnslno" runat="server" />
        <input type="hidden" id="hdnChanged" runat="server" />
        <input type="hidden" id="hdnNetAmount" runat="server" />
        <input type="hidden" id="hdnTotalval" runat="server" />
        <input type="hidden" id="hidnItmCode" runat="server" />
        <input type="hidden" id="hidnBatchNo" runat="server" />
        <div id="divDisplay" runat="server"></div>
        <div id="IndentDataDiv" runat="server">
            <table>
                <tr>
                    <td>Return No</td><td><input type="text" id="txtReturnNo" runat="server" readonly="readonly" /></td>
                    <td>Return Date</td><td><input type="text" id="txtReturnDate" runat="server" readonly="readonly" /></td>
                    <td id="tdClinic" runat="server">Clinic <input type="text" id="txtClinic" runat="server" /><input type="hidden" id="hidClinic" runat="server" /></td>
                </tr>
                <tr>
                    <td>Outlet</td>
                    <td><input type="text" id="txtOutlet" runat="server" onchange="$('#hidOutlet').val(this.value)" /><input type="hidden" id="hidOutlet" runat="server" /></td>
                    <td>Returned By</td><td><input type="text" id="txtReturnedBy" runat="server" /></td>
                    <td>Received By <input type="text" id="txtReceivedBy" runat="server" /></td>
                </tr>
            </table>
            <div id="divStockable" runat="server" style="display: none">Stockable outlet</div>
            <div id="div1" runat="server" style="display: none"></div>
        </div>
        <div id="DivFunctionKeys" runat="server"><input type="button" value="Issued Items" onclick="openItemSearch()" /></div>
        <div id="ItemWiseSearch" runat="server"></div>
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <ContentTemplate>
                <div id="SummaryDiv" runat="server">
                    <div id="div_medIssueList" runat="server">
                        <asp:Repeater ID="RptStoreReturn" runat="server">
                            <HeaderTemplate>
                                <table class="CommonTable">
                                    <tr><th>Sl#</th><th>Issue#</th><th>Issue Date</th><th>Item</th><th>Batch</th><th>Expiry Date</th><th>Qty</th><th>Rate</th><th>Amount</th><th></th></tr>
                            </HeaderTemplate>
                            <ItemTemplate>
                                <tr class="item">
                                    <td><%# Container.ItemIndex + 1 %>
                                        <input type="hidden" id="hidItemSlno" runat="server" value='<%# Container.ItemIndex %>' />
                                        <input type="hidden" id="hidItemmccode" runat="server" value='<%# Eval("MC_CODE") %>' />
                                        <input type="hidden" id="hidItemmcalias" runat="server" value='<%# Eval("MCC_ALIAS") %>' />
                                        <input type="hidden" id="hiditemitcode" runat="server" value='<%# Eval("IT_CODE") %>' />
                                        <input type="hidden" id="hiditemitcdesc" runat="server" value='<%# Eval("ITC_DESC") %>' />
                                        <input type="hidden" id="hiditemsino" runat="server" value='<%# Eval("SI_NO") %>' />
                                        <input type="hidden" id="hiditemsidate" runat="server" value='<%# Eval("SI_DATE") %>' />
                                        <input type="hidden" id="hiditembatchno" runat="server" value='<%# Eval("ITC_BATCH") %>' />
                                        <input type="hidden" id="hidbatch" runat="server" value='<%# Eval("IT_BATCH") %>' />
                                        <input type="hidden" id="hiditemexpdt" runat="server" value='<%# Eval("ITD_EXPDT") %>' />
                                        <input type="hidden" id="hiditemqty" runat="server" value='<%# Eval("ITN_QTY") %>' />
                                        <input type="hidden" id="hiditemrate" runat="server" value='<%# Eval("ITN_RATE") %>' />
                                        <input type="hidden" id="hiditemtotamt" runat="server" value='<%# Eval("ITN_TOTAMNT") %>' />
                                        <input type="hidden" id="hiditemsucode" runat="server" value='<%# Eval("SU_CODE") %>' />
                                        <input type="hidden" id="hiditembatchqty" runat="server" value='<%# Eval("ITNBATCH_QTY") %>' />
                                        <input type="hidden" id="hiditemdoctype" runat="server" value='<%# Eval("ITC_DOCTYPE") %>' />
                                        <input type="hidden" id="hiditemdocno" runat="server" value='<%# Eval("ITC_DOCNO") %>' />
                                        <input type="hidden" id="hiditemdocdt" runat="server" value='<%# Eval("ITD_DOCDATE") %>' />
                                        <input type="hidden" id="hiditemitcslno" runat="server" value='<%# Eval("ITC_SLNO") %>' />
                                        <input type="hidden" id="hiditemprate" runat="server" value='<%# Eval("ITN_PRATE") %>' />
                                        <input type="hidden" id="hiditempurtype" runat="server" value='<%# Eval("ITN_PURTYPE") %>' />
                                        <input type="hidden" id="hiditemmrptype" runat="server" value='<%# Eval("ITN_MRPTYPE") %>' />
                                        <input type="hidden" id="hiditemmrprate" runat="server" value='<%# Eval("ITN_MRPRATE") %>' />
                                        <input type="hidden" id="hiditemitnstrip" runat="server" value='<%# Eval("ITN_STRIP") %>' />
                                        <input type="hidden" id="hiditemitnbox" runat="server" value='<%# Eval("ITN_PACK") %>' />
                                        <input type="hidden" id="hiditembatchrqd" runat="server" value='<%# Eval("MCC_BATCHRQD") %>' />
                                        <input type="hidden" id="hiditemstockable" runat="server" value='<%# Eval("MCC_STOCKABLE") %>' />
                                        <input type="hidden" id="hiditembarcode" runat="server" value='<%# Eval("PDN_BARCODE") %>' />
                                        <input type="hidden" id="hiditemtxcode" runat="server" value='<%# Eval("TX_CODE") %>' />
                                        <input type="hidden" id="hiditemPQoh" runat="server" value='<%# Eval("ITN_QOH") %>' />
                                        <input type="hidden" id="hidSaved" runat="server" value='<%# Eval("SAVED") %>' />
                                        <input type="hidden" id="hidRemoved" runat="server" value='<%# Eval("REMOVED") %>' />
                                        <input type="hidden" id="hidTxnsalper" runat="server" value='<%# Eval("TXN_SALPER") %>' />
                                    </td>
                                    <td><%# Eval("SI_NO") %></td>
                                    <td><%# Eval("SI_DATE") %></td>
                                    <td><%# Eval("ITC_DESC") %></td>
                                    <td><asp:Label ID="lblSlno" runat="server" Text='<%# Eval("ITC_BATCH") %>' /></td>
                                    <td><%# Eval("ITD_EXPDT") %></td>
                                    <td style="text-align: right"><%# Eval("ITN_QTY") %></td>
                                    <td style="text-align: right"><%# Eval("ITN_RATE") %></td>
                                    <td style="text-align: right"><%# Eval("ITN_TOTAMNT") %></td>
                                    <td>
                                        <asp:LinkButton ID="lnkEdit" runat="server" CommandName="EditRow" CommandArgument='<%# Container.ItemIndex %>' Text="Edit" />
                                        <asp:LinkButton ID="lnkDelete" runat="server" CommandName="DeleteRow" CommandArgument='<%# Container.ItemIndex %>' Text="Delete" />
                                    </td>
                                </tr>
                            </ItemTemplate>
                            <FooterTemplate>
                                <tr class="footer">
                                    <td>
                                        <input type="hidden" id="hidfootitemslno" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidFoooterCategoryCode" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidFooterItemCode" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidFooterBatchCode" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hid_batch" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidFooterExpDate" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hdnbatchMandatory" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidfootersucode" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidfooterbatchqty" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidfooterdoctype" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidfooterdocno" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidfooterdocdt" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidfooteritcslno" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidfooterprate" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidfooterpurtype" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidfootermrptype" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidfootermrprate" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidfooteritnstrip" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidfooteritnbox" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidfooterbatchrqd" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidfooterstockable" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidfooterbarcode" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidfootertxcode" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidfooterPQoh" runat="server" clientidmode="Static" />
                                        <input type="hidden" id="hidfootsalper" runat="server" clientidmode="Static" />
                                    </td>
                                    <td><input type="text" id="txtFooterIssno" runat="server" clientidmode="Static" readonly="readonly" size="6" /></td>
                                    <td><input type="text" id="txtFooterIssueDt" runat="server" clientidmode="Static" readonly="readonly" size="9" /></td>
                                    <td><input type="text" id="txtFooterCategoryName" runat="server" clientidmode="Static" readonly="readonly" size="8" />
                                        <input type="text" id="txtFooterItemDesc" runat="server" clientidmode="Static" readonly="readonly" placeholder="Item" /></td>
                                    <td><input type="text" id="txtFooterBatchName" runat="server" clientidmode="Static" readonly="readonly" size="8" /></td>
                                    <td><input type="text" id="txtFooterExpDate" runat="server" clientidmode="Static" readonly="readonly" size="9" /></td>
                                    <td><input type="text" id="txtFooterQty" runat="server" clientidmode="Static" size="5" onkeypress="return NumOnly(event, +$('#hidQtyDecimal').val())" oninput="FooterAmount()" /></td>
                                    <td><input type="text" id="txtFooterRate" runat="server" clientidmode="Static" readonly="readonly" size="6" /></td>
                                    <td><input type="text" id="txtFooterAmt" runat="server" clientidmode="Static" readonly="readonly" size="7" /></td>
                                    <td>
                                        <asp:LinkButton ID="lnkAdd" runat="server" CommandName="AddRow" Text="Add" />
                                        <asp:LinkButton ID="lnkClear" runat="server" CommandName="ClearTxt" Text="Clear" />
                                    </td>
                                </tr>
                                </table>
                            </FooterTemplate>
                        </asp:Repeater>
                        <asp:Repeater ID="RptStoreReturnn" runat="server">
                            <HeaderTemplate>
                                <table class="CommonTable">
                                    <tr><th>Sl#</th><th>Item</th><th>Batch</th><th>Expiry Date</th><th>Qty</th><th>Rate</th><th>Amount</th></tr>
                            </HeaderTemplate>
                            <ItemTemplate>
                                <tr>
                                    <td><%# Container.ItemIndex + 1 %></td>
                                    <td><%# Eval("ITC_DESC") %></td>
                                    <td><%# Eval("ITC_BATCHNO") %></td>
                                    <td><%# Eval("ITD_EXPDATE", "{0:dd/MM/yyyy}") %></td>
                                    <td style="text-align: right"><%# Eval("SRN_QTY") %></td>
                                    <td style="text-align: right"><%# Eval("SRN_RATE") %></td>
                                    <td style="text-align: right"><%# Eval("SRN_AMOUNT") %></td>
                                </tr>
                            </ItemTemplate>
                            <FooterTemplate></table></FooterTemplate>
                        </asp:Repeater>
                    </div>
                </div>
                <div id="divFooterTools" runat="server">
                    Amount <input type="text" id="txtAmount" runat="server" readonly="readonly" />
                    Remarks <textarea id="txtRemarks" runat="server" rows="2" cols="40"></textarea>
                    <button type="button" id="btSave" runat="server">Save</button>
                    <input type="button" id="btnPrint" runat="server" value="Print" onclick="window.print()" />
                    <asp:Button ID="BtnClose" runat="server" Text="Close" UseSubmitBehavior="false" OnClientClick="closePage(); return false;" />
                </div>
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
