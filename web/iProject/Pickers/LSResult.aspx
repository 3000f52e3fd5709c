<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="LSResult.aspx.vb" Inherits="iProject.LSResult" %>
<!DOCTYPE html>
<html>
<head>
  <title>Search results</title>
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <asp:Label ID="lblError" runat="server" ForeColor="Red" />
    <asp:Panel ID="pnlPaging" runat="server" Visible="False">
      Page <asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="True" />
      of <asp:Label ID="lblTotalPages" runat="server" />
      | <asp:Label ID="lblResultCount" runat="server" /> projects |
      <asp:LinkButton ID="FirstPage" runat="server" Text="First" CausesValidation="False" />
      <asp:LinkButton ID="PrevPage" runat="server" Text="Prev" CausesValidation="False" />
      <asp:LinkButton ID="NextPage" runat="server" Text="Next" CausesValidation="False" />
      <asp:LinkButton ID="LastPage" runat="server" Text="Last" CausesValidation="False" />
    </asp:Panel>
    <asp:DataGrid ID="dgResult" runat="server" AutoGenerateColumns="False" DataKeyField="ProjectID" AllowSorting="True" Width="100%">
      <Columns>
        <asp:TemplateColumn HeaderText="Pick">
          <ItemTemplate><asp:CheckBox ID="cbxPick" runat="server" AutoPostBack="True" /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:BoundColumn DataField="ProjectID" HeaderText="ID" SortExpression="vwPJTProjects.ProjectID" />
        <asp:BoundColumn DataField="Type" HeaderText="Type" SortExpression="Type" />
        <asp:BoundColumn DataField="Title" HeaderText="Title" SortExpression="Title" />
        <asp:BoundColumn DataField="Client" HeaderText="Client" SortExpression="Client" />
        <asp:BoundColumn DataField="Status" HeaderText="Status" SortExpression="Status" />
        <asp:BoundColumn DataField="Phases" HeaderText="Phase" SortExpression="Phases" />
      </Columns>
    </asp:DataGrid>
  </form>
</body>
</html>
