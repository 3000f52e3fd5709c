<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="PJTViewer.aspx.vb" Inherits="iProject.PJTViewer" %>
<!DOCTYPE html>
<html>
<head>
  <title>Project</title>
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <h2><asp:Label ID="lblPageTitleCaption" runat="server" Text="Project" />: <asp:Label ID="lblName" runat="server" /></h2>
    <ic:iMLTabs ID="pnTabs" runat="server" />
    <iframe id="ifrViewer" runat="server" name="ifrViewer" width="100%" height="600" frameborder="0"></iframe>
  </form>
</body>
</html>
