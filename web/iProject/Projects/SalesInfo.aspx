<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SalesInfo.aspx.vb" Inherits="iProject.SalesInfo" %>
<!DOCTYPE html>
<html>
<head>
  <title>Sales information</title>
  <link rel="stylesheet" type="text/css" href="../Skins/Default/Style.css" />
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <input type="hidden" id="hProjectID" runat="server" />
    <h3><asp:Label ID="lblPageHeader" runat="server" Text="Sales information" /></h3>
    <asp:Label ID="lblError" runat="server" ForeColor="Red" />
    <asp:ValidationSummary ID="vsThisPage" runat="server" ForeColor="Red" />
    <table>
      <tr>
        <td>Estimated value</td>
        <td>
          <asp:TextBox ID="txtEstValue" runat="server" />
          <asp:RegularExpressionValidator ID="revEstValue" runat="server" ControlToValidate="txtEstValue"
            ValidationExpression="^\s*-?\$?\s*[0-9,]*(\.[0-9]*)?\s*$" ErrorMessage="Estimated value must be a number." Text="*" />
          <asp:LinkButton ID="lbnGetFromQuote" runat="server" Text="Get from quotes" CausesValidation="False" />
        </td>
      </tr>
      <tr>
        <td>Drag-on sales</td>
        <td>
          <asp:TextBox ID="txtDragOn" runat="server" />
          <asp:RegularExpressionValidator ID="revDragOnSales" runat="server" ControlToValidate="txtDragOn"
            ValidationExpression="^\s*-?\$?\s*[0-9,]*(\.[0-9]*)?\s*$" ErrorMessage="Drag-on sales must be a number." Text="*" />
        </td>
      </tr>
      <tr><td>Estimated closure of sale</td><td><telerik:RadDatePicker ID="txtDateClosure" runat="server" /></td></tr>
      <tr><td>Source</td><td><asp:TextBox ID="txtSource" runat="server" /></td></tr>
      <tr>
        <td>Confidence</td>
        <td>
          <ic:iDropDownList ID="ddlConfidence" runat="server"
            SQLString="SELECT LookupKey, Description FROM tblPJTLookup WHERE LookupCat = N'Confidence' ORDER BY DispOrder" />
        </td>
      </tr>
      <tr><td>Remarks</td><td><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" Columns="50" /></td></tr>
    </table>
    <p>
      <asp:LinkButton ID="lbnSave" runat="server" Text="Save" />
      | <ic:ConfirmationLinkButton ID="lbnRevert" runat="server" Text="Revert" CausesValidation="False" ConfirmText="Discard the changes and reload the saved values?" />
    </p>
  </form>
</body>
</html>
