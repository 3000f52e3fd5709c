<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SalesOutlook.aspx.vb" Inherits="iProject.SalesOutlook" %>
<!DOCTYPE html>
<html>
<head>
  <title>Sales outlook</title>
  <link rel="stylesheet" type="text/css" href="../Skins/Default/Style.css" />
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <h2>Sales outlook</h2>
    <p>
      From <telerik:RadDatePicker ID="txtStartDate" runat="server" onchange="this.form.submit();" />
      to <telerik:RadDatePicker ID="txtEndDate" runat="server" onchange="this.form.submit();" />
      Confidence:
      <ic:iDropDownList ID="ddlConfidence" runat="server" AutoPostBack="True"
        SQLString="SELECT LookupKey, Description FROM tblPJTLookup WHERE LookupCat = N'Confidence' ORDER BY DispOrder" />
      Type:
      <ic:iDropDownList ID="ddlProjectType" runat="server" AutoPostBack="True"
        SQLString="SELECT LookupKey, Description FROM tblPJTLookup WHERE LookupCat = N'ProjectType' ORDER BY DispOrder" />
    </p>
    <asp:Label ID="lblError" runat="server" ForeColor="Red" />
    <table>
      <tr>
        <th class="cellOutLine">Month</th>
        <asp:Repeater ID="rptMthName" runat="server">
          <ItemTemplate><th class="cellOutLine"><%# Eval("Mth", "{0:MMM yyyy}") %></th></ItemTemplate>
        </asp:Repeater>
      </tr>
      <tr>
        <th class="cellOutLine">Forecast</th>
        <asp:Literal ID="litEstValue" runat="server" />
      </tr>
      <tr>
        <th class="cellOutLine">Drag-on</th>
        <asp:Literal ID="litDragOn" runat="server" />
      </tr>
    </table>
    <asp:Repeater ID="rptSumEstValue" runat="server" />
    <asp:Repeater ID="rptSumDragOn" runat="server" />
  </form>
</body>
</html>
