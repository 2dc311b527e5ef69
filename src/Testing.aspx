<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Testing.aspx.vb" Inherits="WebApplication1._Testing" %>
<html>
<head><title>Parts</title></head>
<body>
    <form id="form1" runat="server">
        <asp:DataGrid ID="dgTesting" runat="server" AllowPaging="True"
            OnItemCommand="dgTesting_ItemCommand" OnPageIndexChanged="dgTesting_paging">
            <Columns>
                <asp:ButtonColumn CommandName="Select" Text="Select" />
            </Columns>
        </asp:DataGrid>
        <p>NIIN: <asp:TextBox ID="txtNIIN" runat="server" /></p>
        <p>FSC: <asp:TextBox ID="txtFSC" runat="server" /></p>
        <p>Noun: <asp:TextBox ID="txtNoun" runat="server" /></p>
        <p>Shop: <asp:TextBox ID="txtShop" runat="server" /></p>
    </form>
</body>
</html>
