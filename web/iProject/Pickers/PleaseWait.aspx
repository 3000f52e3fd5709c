<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="PleaseWait.aspx.vb" Inherits="iProject.PleaseWait" %>
<!DOCTYPE html>
<html>
<head><title>Please wait</title></head>
<body>
  <form id="Form1" method="post" runat="server">
    <p>Searching, please wait...</p>
  </form>
</body>
</html>
