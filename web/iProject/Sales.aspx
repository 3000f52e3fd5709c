<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Sales.aspx.vb" Inherits="iProject.SalesHome" %>
<!DOCTYPE html>
<html>
<head>
  <title>Sales</title>
  <link rel="stylesheet" type="text/css" href="Skins/Default/Style.css" />
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <h2>Sales</h2>
    <p>
      <igw:RedirectLinkButton ID="rlbnNewProj" runat="server" Text="New sale" URL="Projects/NewProject.aspx?PType=Sales" IsPopup="True" PWidth="700" PHeight="530" />
      <asp:LinkButton ID="lbnMainNew" runat="server" Text="New" Visible="False" />
      <asp:LinkButton ID="lbnShowActive" runat="server" Text="Active" Visible="False" />
      <asp:LinkButton ID="lbnShowPending" runat="server" Text="Pending" Visible="False" />
      <asp:LinkButton ID="lbnShowAllPending" runat="server" Text="All pending" Visible="False" />
      <igw:RedirectLinkButton ID="rlbnActiveProjects" runat="server" Text="Active projects" Visible="False" />
      <igw:RedirectLinkButton ID="rlbnPendingProjects" runat="server" Text="Pending projects" Visible="False" />
    </p>
    <div id="divMain" runat="server">
      <p><asp:Literal ID="litProjCount" runat="server" /></p>
      <h3>Active</h3>
      <p><asp:Literal ID="litProjActive" runat="server" /></p>
      <asp:Repeater ID="rptActiveProjects" runat="server">
        <HeaderTemplate><ul></HeaderTemplate>
        <ItemTemplate>
          <li><a href='Projects/PJTViewer.htm?PID=<%# Server.UrlEncode(Eval("ProjectID") & "") %>' target="_blank"><%# Server.HtmlEncode(Eval("ProjectID") & "") %></a>
            (<%# Server.HtmlEncode(Eval("Status") & "") %>)</li>
        </ItemTemplate>
        <FooterTemplate></ul></FooterTemplate>
      </asp:Repeater>
      <h3>Pending</h3>
      <p><asp:Literal ID="litProjPending" runat="server" /></p>
      <asp:Repeater ID="rptPendingProjects" runat="server">
        <HeaderTemplate><ul></HeaderTemplate>
        <ItemTemplate>
          <li><a href='Projects/PJTViewer.htm?PID=<%# Server.UrlEncode(Eval("ProjectID") & "") %>' target="_blank"><%# Server.HtmlEncode(Eval("ProjectID") & "") %></a>
            (<%# Server.HtmlEncode(Eval("Status") & "") %>)</li>
        </ItemTemplate>
        <FooterTemplate></ul></FooterTemplate>
      </asp:Repeater>
      <p><igw:RedirectLinkButton ID="rlbnShowAllPending" runat="server" Text="Show all sales" URL="Projects/SalesListing.aspx?Type=Sales" /></p>
      <iframe id="ifSF" runat="server" src="Projects/SalesFunnel.aspx?Type=Sales" width="100%" height="300" frameborder="0"></iframe>
    </div>
  </form>
</body>
</html>
