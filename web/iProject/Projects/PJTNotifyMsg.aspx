<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="PJTNotifyMsg.aspx.vb" Inherits="iProject.PJTNotifyMsg" %>
<!DOCTYPE html>
<html>
<head>
  <title>Stage notification</title>
  <ic:SkinResource ID="sr1" runat="server" />
</head>
<body>
  <form id="form1" method="post" runat="server">
    <h3><asp:Label ID="lblTitle" runat="server" /></h3>
    <asp:Label ID="lblStatus" runat="server" ForeColor="Red" />
    <table>
      <tr>
        <td valign="top">To</td>
        <td><asp:CheckBoxList ID="chkPjtRolesTo" runat="server" DataTextField="Description" DataValueField="RoleType" /></td>
      </tr>
      <tr>
        <td valign="top">Cc</td>
        <td>
          <asp:CheckBoxList ID="chkPjtRolesCc" runat="server" DataTextField="Description" DataValueField="RoleType" />
          <asp:TextBox ID="txtCc" runat="server" Width="400" />
        </td>
      </tr>
      <tr><td>Subject</td><td><asp:TextBox ID="txtSubject" runat="server" Width="400" /></td></tr>
      <tr><td valign="top">Message</td><td><asp:TextBox ID="txtMsg" runat="server" TextMode="MultiLine" Rows="12" Columns="70" /></td></tr>
    </table>
    <p>
      <ic:SingleClickConfirmationButton ID="cfmEmailClient" runat="server" Text="Send" ConfirmText="Send this notification?" />
      <asp:Button ID="btnEmailMe" runat="server" Text="Send to me only" />
    </p>
  </form>
</body>
</html>
