<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SalesProjectReport.aspx.vb" Inherits="iProject.SalesProjectReport" %>
<!DOCTYPE html>
<html>
<head>
  <title>Sales and project report</title>
  <link rel="stylesheet" type="text/css" href="../Skins/Default/Style.css" />
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <h2><asp:Label ID="lblTitle" runat="server" Text="Sales and project report" /></h2>
    <asp:Panel ID="pnSearch" runat="server">
      <table>
        <tr><td>Project ID</td><td><asp:TextBox ID="txtID" runat="server" /></td></tr>
        <tr><td>Title</td><td><asp:TextBox ID="txtTitle" runat="server" /></td></tr>
        <tr><td>Include</td><td><asp:CheckBox ID="chkSales" runat="server" Text="Sales" Checked="True" /> <asp:CheckBox ID="chkProjects" runat="server" Text="Projects" Checked="True" /></td></tr>
        <tr><td>Person</td><td><ic:iDropDownList ID="ddlPersons" runat="server" /></td></tr>
        <tr><td>From</td><td><telerik:RadDatePicker ID="dteFrom" runat="server" /> to <telerik:RadDatePicker ID="dteTo" runat="server" /></td></tr>
      </table>
      <asp:Button ID="btnGenerate" runat="server" Text="Generate" />
      <asp:Button ID="btnExcel" runat="server" Text="Excel" />
    </asp:Panel>
    <asp:DataGrid ID="dgReport" runat="server" AutoGenerateColumns="True" BorderWidth="1" CellPadding="2" />
  </form>
</body>
</html>
