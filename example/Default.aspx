<%@ Page Language="C#" AutoEventWireup="false" Inherits="Example.DefaultPage" %>
<%@ Register TagPrefix="uc" TagName="ActPay1" Src="~/UCActPay1.ascx" %>
<%@ Register TagPrefix="uc" TagName="ActPayVisa1" Src="~/ActPayVisa1.ascx" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>支付沖銷明細</title>
<script type="text/javascript">
    // 結案: the grid row's adjustment is its available amount less the detail amounts it owns.
    function GetAutoAdjMoney(objCbx, intGridIdx) {
        var objRow = objCbx.closest('tr'), objAdj = objRow.querySelector('input[name$="$TBdgAdjustMoney"]');
        var fnVal = function (strX) { return parseFloat((strX || '').replace(/,/g, '')) || 0; };
        if (!objCbx.checked) { objAdj.value = ''; return; }
        var dbMoney = fnVal(objRow.querySelector('input[name$="$TBdgAcvMoney"]').value);
        document.querySelectorAll('input[myparentindex="' + intGridIdx + '"][name$="$TBdlAcvMoney"]').forEach(function (objTb) { dbMoney -= fnVal(objTb.value); });
        objAdj.value = (Math.round(dbMoney * 100) / 100).toLocaleString('en-US');
    }
    function fnCallPhraseDialog(strId) {
        // Stand-in for the larger program's phrase picker: the browser's prompt, prefilled with the box's text.
        var objTb = document.getElementById(strId), strX = prompt('片語', objTb.value);
        if (strX !== null) { objTb.value = strX; }
    }
</script>
</head>
<body>
<form id="form1" runat="server">
    <p>
        年度<asp:TextBox ID="TBYear" runat="server" Text="115" Columns="4" />
        月份<asp:TextBox ID="TBMonth" runat="server" Text="12" Columns="2" />
        傳票號<asp:TextBox ID="TBAcmNo" runat="server" Text="1" Columns="4" />
        原傳票號<asp:TextBox ID="TBAcmNoPrv" runat="server" Text="1" Columns="4" />
        傳票號1<asp:TextBox ID="TBAcmNo1" runat="server" Text="0" Columns="4" />
        支付年度<asp:TextBox ID="TBPayYear" runat="server" Text="115" Columns="4" />
        支付號<asp:TextBox ID="TBPayNo" runat="server" Text="1" Columns="4" />
        字號<asp:TextBox ID="TBWordNum" runat="server" Text="W001" Columns="6" />
        案件類別<asp:TextBox ID="TBModFlag" runat="server" Text="1" Columns="2" />
        使用者等級<asp:TextBox ID="TBUserLevel" runat="server" Text="9" Columns="2" />
    </p>
    <uc:ActPay1 ID="UCActPay1" runat="server" />
    <uc:ActPayVisa1 ID="UCActPayVisa1" runat="server" />
    <p>
        <asp:Button ID="BtnAdd" runat="server" Text="新增" />
        <asp:Button ID="BtnEdit" runat="server" Text="修改" />
        <asp:Button ID="BtnDelete" runat="server" Text="刪除" />
        <asp:Button ID="BtnSave" runat="server" Text="存檔" />
        <asp:Button ID="BtnCancel" runat="server" Text="取消" />
        狀態<asp:Label ID="LBStatus" runat="server" />
    </p>
    <p>沖銷總額<asp:Label ID="LBTotal" runat="server" /></p>
    <p>日期註記<asp:TextBox ID="TBDateMemo" runat="server" /> 簽證列<asp:Label ID="LBDataNo" runat="server" /></p>
    <p><asp:Label ID="LBMsg" runat="server" ForeColor="Red" EnableViewState="false" /></p>
</form>
</body>
</html>
