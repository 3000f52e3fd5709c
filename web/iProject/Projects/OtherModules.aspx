<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="OtherModules.aspx.vb" Inherits="iProject.OtherModules" %>
<!DOCTYPE html>
<html>
<head>
  <title>Other modules</title>
  <link rel="stylesheet" type="text/css" href="../Skins/Default/Style.css" />
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <input type="hidden" id="hRoleID" runat="server" />
    <p>
      <asp:Repeater ID="rptLinks" runat="server">
        <ItemTemplate>
          <a href='<%# "OtherModules.aspx?PID=" & HttpUtility.UrlEncode(Request.QueryString("PID") & "") & "&OM=" & HttpUtility.UrlEncode(NZStr(Eval("TabName"), "")) & "&" & HttpUtility.UrlEncode(Microsoft.VisualBasic.ChrW(171) & "pnTabKey" & Microsoft.VisualBasic.ChrW(187)) & "=" & HttpUtility.UrlEncode(Request.QueryString(Microsoft.VisualBasic.ChrW(171) & "pnTabKey" & Microsoft.VisualBasic.ChrW(187)) & "") %>'><%# Server.HtmlEncode(NZStr(Eval("TabName"), "")) %></a>
        </ItemTemplate>
        <SeparatorTemplate> | </SeparatorTemplate>
      </asp:Repeater>
    </p>
    <iframe id="ifrOMPage" runat="server" width="100%" height="600" frameborder="0"></iframe>
  </form>
</body>
</html>
