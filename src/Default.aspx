<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Default.aspx.vb" Inherits="WebApplication1._Default" %>
<html>
<head><title>Shops</title></head>
<body>
    <form id="form1" runat="server">
        Shop:
        <asp:DropDownList ID="DropDownList1" runat="server" AutoPostBack="True" AppendDataBoundItems="True"
            DataSourceID="SqlDataSource1" DataTextField="Shop" DataValueField="Shop">
            <asp:ListItem Value="">Choose a shop</asp:ListItem>
        </asp:DropDownList>
        <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MAN_DREP %>"
            SelectCommand="SELECT DISTINCT [Shop] FROM [MTP_master] ORDER BY [Shop]" />
    </form>
</body>
</html>
