<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="PJTNotifyMsg_I.aspx.vb" Inherits="iProject.PJTNotifyMsg_I_Quotient" %>
<!DOCTYPE html>
<html>
<head>
  <title>Invoice notification</title>
  <ic:SkinResource ID="sr1" runat="server" />
</head>
<body>
  <form id="form1" method="post" runat="server">
    <h3><asp:Label ID="lblTitle" runat="server" /></h3>
    <p><asp:HyperLink ID="hlBack" runat="server" Text="Back to the stage" /></p>
    <asp:Label ID="lblStatus" runat="server" ForeColor="Red" />
    <table>
      <tr>
        <td>To</td>
        <td>
          <asp:TextBox ID="txtTo" runat="server" Width="400" />
          <asp:CheckBox ID="chkUpdEmail" runat="server" Text="Save this address as the client's e-mail" />
        </td>
      </tr>
      <tr><td>Cc</td><td><asp:TextBox ID="txtCc" runat="server" Width="400" /></td></tr>
      <tr><td>Subject</td><td><asp:TextBox ID="txtSubject" runat="server" Width="400" /></td></tr>
      <tr><td>Amount to pay</td><td><asp:TextBox ID="txtPayAmt" runat="server" /></td></tr>
      <tr>
        <td valign="top">Payment options</td>
        <td>
          <asp:CheckBoxList ID="chkPayOptions" runat="server">
            <asp:ListItem Value="Card">Credit card online</asp:ListItem>
            <asp:ListItem Value="Citi">Credit card (Citibank)</asp:ListItem>
            <asp:ListItem Value="Bank">Bank transfer</asp:ListItem>
          </asp:CheckBoxList>
        </td>
      </tr>
      <tr><td valign="top">Message</td><td><asp:TextBox ID="txtMsg" runat="server" TextMode="MultiLine" Rows="12" Columns="70" /></td></tr>
    </table>
    <p>
      <ic:SingleClickConfirmationButton ID="cfmEmailClient" runat="server" Text="Send to client" ConfirmText="Send this e-mail to the client?" />
      <asp:Button ID="btnEmailMe" runat="server" Text="Send to me only" />
    </p>
  </form>
</body>
</html>
