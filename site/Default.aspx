<%@ Page Title="SOLMEREN-Deploy" MasterPageFile="~/MasterPage.master" AutoEventWireup="false" Inherits="_Default" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h3>Connections</h3>
    <asp:TextBox ID="Status_TextBox" runat="server" TextMode="MultiLine" Rows="25" Columns="160" ReadOnly="true" />
    <h3>Configuration</h3>
    <asp:TextBox ID="Configuration_TextBox" runat="server" TextMode="MultiLine" Rows="15" Columns="160" ReadOnly="true" />
</asp:Content>
