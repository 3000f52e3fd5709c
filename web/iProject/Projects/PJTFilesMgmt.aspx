<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="PJTFilesMgmt.aspx.vb" Inherits="iProject.PJTFilesMgmt" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
  <title>Project folder</title>
  <ic:SkinResource ID="sr1" runat="server" />
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <h3><asp:Literal ID="PageTitle" runat="server" Text="Project folder" /></h3>
    <asp:Label ID="lblErr" runat="server" ForeColor="Red" />
    <input type="hidden" id="hLoaded" runat="server" />
    <input type="hidden" id="hRefresh" runat="server" />
    <iframe id="ifrmViewFolders" runat="server" width="100%" height="600" frameborder="0"></iframe>
  </form>
</body>
</html>
