<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Search.aspx.vb" Inherits="iProject.Search" %>
<!DOCTYPE html>
<html>
<head>
  <title>Pick a project</title>
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <iframe id="frmTop" runat="server" name="SearchBar" src="GeneralCRM_LSPicker.aspx" width="100%" height="190" frameborder="0"></iframe>
    <iframe id="frmBottom" runat="server" name="SearchResult" src="LSResult.aspx" width="100%" height="330" frameborder="0"></iframe>
  </form>
</body>
</html>
