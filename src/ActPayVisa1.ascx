<%@ Control Language="C#" AutoEventWireup="false" Inherits="AppCtrlOffSet.UCActPayVisa1" %>
<input type="hidden" id="savescrollpos" runat="server" />
<asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="False" CellPadding="3">
    <Columns>
        <asp:TemplateColumn HeaderText="簽證">
            <ItemTemplate>
                <asp:Label ID="LBdgAcvNo" runat="server" Text='<%# Eval("acvNo") %>' />
                <asp:Button ID="BtnSplit" runat="server" Text="拆分" OnClick="BtnSplit_Click" CssClass='<%# Container.ItemIndex %>' />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="預算年月">
            <ItemTemplate>
                <asp:TextBox ID="TBdgBgtYear" runat="server" Columns="3" /><asp:TextBox ID="TBdgBgtMonth" runat="server" Columns="2" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="經資門／預算來源／單位">
            <ItemTemplate>
                <asp:TextBox ID="TBdgAccKindName" runat="server" /><asp:TextBox ID="TBdgBgtSourName" runat="server" /><asp:TextBox ID="TBdgBgtDepName" runat="server" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="業務計畫／預算計畫／用途別">
            <ItemTemplate>
                <asp:TextBox ID="TBdgBizName" runat="server" /><asp:TextBox ID="TBdgPlanName" runat="server" /><asp:TextBox ID="TBdgOulName" runat="server" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="剩餘金額／摘要">
            <ItemTemplate>
                <asp:TextBox ID="TBdgAcvMoney" runat="server" /><asp:TextBox ID="TBdgAcvMemo" runat="server" />
                <asp:CheckBox ID="CBdgPrePayFlag" runat="server" Text="預付" /><asp:CheckBox ID="CBdgInspect" runat="server" Text="查核" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="結案／調整數／繳回單號">
            <ItemTemplate>
                <asp:CheckBox ID="CBdgClose" runat="server" Text="結案" /><asp:TextBox ID="TBdgAdjustMoney" runat="server" Columns="8" /><asp:TextBox ID="TBPayBackNo" runat="server" Columns="8" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="沖銷明細">
            <ItemTemplate>
                <asp:DataList ID="DataList1" runat="server" OnItemCreated="DataList1_ItemCreated" OnItemDataBound="DataList1_ItemDataBound">
                    <ItemTemplate>
                        <asp:Label ID="LBdlNo" runat="server" Text="明細" />
                        <asp:Image ID="IMdlacvExchNo" runat="server" AlternateText="傳票" />
                        <asp:DropDownList ID="DDLdlAccKind" runat="server" /><asp:DropDownList ID="DDLdlBgtSour" runat="server" />
                        <asp:DropDownList ID="DLLdlBgtDepName" runat="server" /><asp:DropDownList ID="DLLdlBizName" runat="server" />
                        <asp:DropDownList ID="DDLdlPlanName" runat="server" /><asp:DropDownList ID="DDLdlOulName" runat="server" />
                        金額<asp:TextBox ID="TBdlAcvMoney" runat="server" Columns="10" /> 摘要<asp:TextBox ID="TBdlAcvMemo" runat="server" />
                        <asp:CheckBox ID="CBdlPrePayFlag" runat="server" Text="預付" /><asp:CheckBox ID="CBdlInspect" runat="server" Text="查核" />
                        傳票<asp:Label ID="LBdlExchNo" runat="server" /> 轉帳<asp:Label ID="LBdlTranID" runat="server" /><asp:Label ID="LBdlTranBNo" runat="server" />
                        <asp:Label ID="LBdlTranDTime" runat="server" /><asp:Label ID="LBdlTranUser" runat="server" />
                        <asp:Label ID="LBdlExchNo1" runat="server" /><asp:Label ID="LBdlTranID1" runat="server" />
                        <asp:Button ID="BtnGBA" runat="server" Text="GBA" OnClick="BtnGBA_Click" />
                        <asp:DataList ID="DataList2" runat="server">
                            <ItemTemplate>
                                GBA <asp:DropDownList ID="DDLdl2Kind" runat="server" /><asp:DropDownList ID="DDLdl2bgtSource" runat="server" />
                                <asp:DropDownList ID="DDLdl2Plan" runat="server" /><asp:DropDownList ID="DDLdl2Oul" runat="server" />
                                <asp:CheckBox ID="CBdl2PayKind" runat="server" Text="預付" />
                            </ItemTemplate>
                        </asp:DataList>
                    </ItemTemplate>
                </asp:DataList>
            </ItemTemplate>
        </asp:TemplateColumn>
    </Columns>
</asp:DataGrid>
