<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ContactProjects.aspx.vb" Inherits="iProject.ContactProjects" %>
<!DOCTYPE html>
<html>
<head>
  <title>Projects of the contact</title>
  <link rel="stylesheet" type="text/css" href="../Skins/Default/Style.css" />
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <asp:Label ID="lblError" runat="server" ForeColor="Red" />
    <table id="tblOrg" runat="server">
      <tr runat="server"><td runat="server">Organisation <asp:DropDownList ID="ddlOrganisation" runat="server" /></td></tr>
    </table>
    <asp:Panel ID="pnlPaging" runat="server">
      <asp:LinkButton ID="FirstPage" runat="server" Text="First" />
      <asp:LinkButton ID="PrevPage" runat="server" Text="Prev" />
      <asp:LinkButton ID="NextPage" runat="server" Text="Next" />
      <asp:LinkButton ID="LastPage" runat="server" Text="Last" />
      | Page <asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="True" />
      of <asp:Label ID="lblTotalPages" runat="server" />
      | <asp:Label ID="lblResultCount" runat="server" /> projects
    </asp:Panel>
    <asp:DataGrid ID="dgProjects" runat="server" AutoGenerateColumns="False" PageSize="10" BorderWidth="1" CellPadding="2">
      <Columns>
        <asp:HyperLinkColumn HeaderText="Project ID" DataTextField="ProjectID" DataNavigateUrlField="ProjectID" DataNavigateUrlFormatString="PJTViewer.htm?PID={0}" Target="_blank" />
        <asp:BoundColumn HeaderText="Title" DataField="Title" />
        <asp:BoundColumn HeaderText="Client" DataField="Client" />
        <asp:BoundColumn HeaderText="Status" DataField="Status" />
      </Columns>
    </asp:DataGrid>
  </form>
</body>
</html>
