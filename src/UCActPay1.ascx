<%@ Control Language="C#" AutoEventWireup="false" Inherits="AppCtrlOffSet.UCActPay1" %>
標記日期<asp:TextBox ID="TBAcpMarkDate" runat="server" Columns="10" />
支付金額<asp:TextBox ID="TBPayMoney" runat="server" Columns="10" />
沖銷支付號<asp:DropDownList ID="DDLAcpPayNo1" runat="server" />
組別<asp:TextBox ID="TBGroupNo" runat="server" Columns="4" />
說明<asp:TextBox ID="TBPayMemo" runat="server" />
<input type="button" id="BtnPhrase" runat="server" value="片語" />
