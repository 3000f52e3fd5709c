<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="PJTSecurity.aspx.vb" Inherits="iProject.PJTSecurity" %>
<!DOCTYPE html>
<html>
<head>
  <title>Project security</title>
  <link rel="stylesheet" type="text/css" href="../Skins/Default/Style.css" />
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <h3>Security</h3>
    <asp:Label ID="lblError" runat="server" ForeColor="Red" />
    <asp:DataGrid ID="dgProjectSec" runat="server" AutoGenerateColumns="False" DataKeyField="ModName" ShowHeader="False" ShowFooter="True">
      <Columns>
        <asp:TemplateColumn>
          <ItemTemplate>
            <asp:DataGrid ID="dgModPermission" runat="server" AutoGenerateColumns="False" DataKeyField="Permission">
              <Columns>
                <asp:BoundColumn DataField="Description" />
                <asp:TemplateColumn>
                  <HeaderTemplate><asp:Button ID="btnUpdate" runat="server" Text="Update" CausesValidation="False" /></HeaderTemplate>
                  <ItemTemplate><igw:TargetPickerTextBox ID="txtTarget" runat="server" Text='<%# Eval("Target") %>' /></ItemTemplate>
                </asp:TemplateColumn>
              </Columns>
            </asp:DataGrid>
          </ItemTemplate>
          <FooterTemplate><asp:Button ID="btnAllUpdate" runat="server" Text="Update all" CausesValidation="False" /></FooterTemplate>
        </asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
  </form>
</body>
</html>
