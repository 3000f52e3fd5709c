<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="PJTRoles.aspx.vb" Inherits="iProject.PJTRoles" %>
<!DOCTYPE html>
<html>
<head>
  <title>Project people</title>
  <ic:SkinResource ID="sr1" runat="server" />
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <h3>People</h3>
    <asp:Label ID="lblError" runat="server" ForeColor="Red" />
    <asp:DataGrid ID="dgRoles" runat="server" AutoGenerateColumns="False" DataKeyField="RoleID">
      <Columns>
        <asp:TemplateColumn HeaderText="Name">
          <ItemTemplate>
            <igw:RedirectLinkButton ID="rlbCP" runat="server" Text='<%# Eval("DisplayName") %>' CausesValidation="False"
              URL='<%# "../../iContact/Contacts/ContactViewer.htm?PID=" & NZStr(Eval("PersonID"), "") %>' IsPopup="True" PWidth="915" PHeight="600" />
            <asp:Label ID="lblPriTag" runat="server" Text="(primary contact)" Visible='<%# NZInt(Eval("PriContact"), 0) <> 0 %>' />
          </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="Organisation">
          <ItemTemplate><asp:Label ID="lblOrg" runat="server" Text='<%# Eval("Organisation") %>' /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:BoundColumn DataField="RoleType" HeaderText="Role" />
        <asp:TemplateColumn>
          <ItemTemplate>
            <asp:LinkButton ID="lbnSetPrimary" runat="server" CommandName="SetPrimary" Text="Set as primary" CausesValidation="False"
              Visible='<%# NZInt(Eval("PriContact"), 0) = 0 %>' />
            <asp:LinkButton ID="lbnRemove" runat="server" CommandName="Remove" Text="Remove" CausesValidation="False"
              OnClientClick="return confirm('Remove this person from the project?');" />
          </ItemTemplate>
        </asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>

    <h3>Add a person</h3>
    <p>
      Role
      <ic:iDropDownList ID="ddlRoleType" runat="server"
        SQLString="SELECT LookupKey, Description FROM tblPJTLookup WHERE LookupCat = N'RType' ORDER BY DispOrder" />
      Person <ict:iContactPickerACTB ID="txtRoleID" runat="server" />
      <ic:SingleClickButton ID="btnNewClient" runat="server" Text="Add" CausesValidation="False" />
    </p>
  </form>
</body>
</html>
