<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SalesFunnel.aspx.vb" Inherits="iProject.SalesFunnel" %>
<!DOCTYPE html>
<html>
<head>
  <title>Funnel</title>
  <link rel="stylesheet" type="text/css" href="../Skins/Default/Style.css" />
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <p>
      Type:
      <ic:iDropDownList ID="ddlProjectType" runat="server" AutoPostBack="True"
        SQLString="SELECT LookupKey, Description FROM tblPJTLookup WHERE LookupCat = N'ProjectType' ORDER BY DispOrder" />
      <asp:Label ID="lblFilter" runat="server" Text="Type starts with:" />
      <asp:TextBox ID="txtFilter" runat="server" />
      <asp:Button ID="btnFilter" runat="server" Text="Filter" />
    </p>
    <asp:Repeater ID="rptSalesFunnel" runat="server">
      <HeaderTemplate><table width="100%"></HeaderTemplate>
      <ItemTemplate>
        <tr>
          <td width="25%"><%# Server.HtmlEncode(Eval("Status") & "") %></td>
          <td><asp:Literal ID="litFunnelRow" runat="server" /></td>
        </tr>
      </ItemTemplate>
      <FooterTemplate></table></FooterTemplate>
    </asp:Repeater>
  </form>
</body>
</html>
