<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="PJTMain2.aspx.vb" Inherits="iProject.PJTMain2" %>
<!DOCTYPE html>
<html>
<head>
  <title>Project details</title>
  <ic:SkinResource ID="sr1" runat="server" />
</head>
<body>
  <form id="form1" method="post" runat="server">
    <telerik:RadStyleSheetManager ID="RadStyleSheetManager2" runat="server" />
    <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
    <input type="hidden" id="hHaveChanged" runat="server" value="0" />
    <input type="hidden" id="hScript" runat="server" />
    <input type="hidden" id="hTypeChanged" runat="server" />
    <input type="hidden" id="hfCRoleID" runat="server" />
    <input type="hidden" id="hfCPersonID" runat="server" />
    <asp:Label ID="lblError" runat="server" ForeColor="Red" />

    <h3>Project</h3>
    <table>
      <tr><td>Title</td><td><asp:TextBox ID="txtPJTTitle" runat="server" Width="300" /></td></tr>
      <tr>
        <td>Status</td>
        <td>
          <ic:iDropDownList ID="ddlPJTStatus" runat="server"
            SQLString="SELECT LookupKey, Description FROM tblPJTLookup WHERE LookupCat = N'Status' ORDER BY DispOrder" />
        </td>
      </tr>
      <tr>
        <td>Type</td>
        <td>
          <ic:iDropDownList ID="ddlPJTType" runat="server"
            SQLString="SELECT LookupKey, Description FROM tblPJTLookup WHERE LookupCat = N'ProjectType' ORDER BY DispOrder" />
        </td>
      </tr>
      <tr><td>Remarks</td><td><asp:TextBox ID="txtPJTRemarks" runat="server" TextMode="MultiLine" Rows="3" Columns="50" /></td></tr>
      <tr><td>&nbsp;</td><td><ic:SingleClickButton ID="btnPJTSave" runat="server" Text="Save" /></td></tr>
    </table>

    <h3>Client</h3>
    <table>
      <tr><td>Name</td><td><asp:Label ID="lblCustName" runat="server" /> <asp:LinkButton ID="btnMoreInfo" runat="server" Text="More info" CausesValidation="False" /></td></tr>
      <tr><td>Mobile</td><td><asp:Label ID="lblCustMobile" runat="server" /></td></tr>
      <tr><td>Tel</td><td><asp:Label ID="lblCustTel" runat="server" /></td></tr>
      <tr><td>Email</td><td><asp:Label ID="lblCustEmail" runat="server" /></td></tr>
    </table>

    <h3>Communication</h3>
    <asp:RadioButtonList ID="rblPJTComType" runat="server" RepeatDirection="Horizontal">
      <asp:ListItem Value="Phone">Phone</asp:ListItem>
      <asp:ListItem Value="Email">Email</asp:ListItem>
      <asp:ListItem Value="Meeting">Meeting</asp:ListItem>
      <asp:ListItem Value="Other">Other</asp:ListItem>
    </asp:RadioButtonList>
    <asp:TextBox ID="txtPJTComms" runat="server" TextMode="MultiLine" Rows="3" Columns="60" />
    <ic:SingleClickButton ID="btnPJTCommsSave" runat="server" Text="Add note" CausesValidation="False" />
    <asp:Panel ID="pnlPJTComms" runat="server">
      <asp:Repeater ID="rptPJTComms" runat="server">
        <HeaderTemplate><table border="1" width="100%"><tr><th>Date</th><th>Subject</th><th>Note</th><th>By</th></tr></HeaderTemplate>
        <ItemTemplate>
          <tr>
            <td><%# Eval("TargetDate", "{0:d MMM yyyy HH:mm}") %></td>
            <td><%# Server.HtmlEncode(NZStr(Eval("Subject"), "")) %></td>
            <td><%# Server.HtmlEncode(NZStr(Eval("Remarks"), "")) %></td>
            <td><%# Server.HtmlEncode(NZStr(Eval("CreatedByName"), "")) %></td>
          </tr>
        </ItemTemplate>
        <FooterTemplate></table></FooterTemplate>
      </asp:Repeater>
    </asp:Panel>
  </form>
</body>
</html>
