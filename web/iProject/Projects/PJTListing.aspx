<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="PJTListing.aspx.vb" Inherits="iProject.PJTListing" %>
<!DOCTYPE html>
<html>
<head>
  <title>My projects</title>
  <link rel="stylesheet" type="text/css" href="../Skins/Default/Style.css" />
  <script type="text/javascript">
    // Collapses or expands the status sidebar (the arrow in its first row).
    function decide() {
      var h = document.getElementById('hShowDetails'), show = (h.value == '0'), i, d;
      h.value = show ? '1' : '0';
      for (i = 0; (d = document.getElementById('dvStatus' + i)) != null; i++) d.style.display = show ? '' : 'none';
    }
  </script>
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <h2>My projects</h2>
    <p>
      Type:
      <ic:iDropDownList ID="ddlProjectType" runat="server" AutoPostBack="True"
        SQLString="SELECT LookupKey, Description FROM tblPJTLookup WHERE LookupCat = N'ProjectType' ORDER BY DispOrder" />
      <asp:Label ID="lblFilter" runat="server" Text="Type starts with:" />
      <asp:TextBox ID="txtFilter" runat="server" />
      <asp:Button ID="btnFilter" runat="server" Text="Filter" />
    </p>
    <table width="100%">
      <tr>
        <td valign="top" width="180">
          <asp:Repeater ID="rptSalesFunnel" runat="server">
            <HeaderTemplate><table width="100%"></HeaderTemplate>
            <ItemTemplate>
              <tr><td><asp:Literal ID="litFunnelRow" runat="server" /></td><asp:Literal ID="litFunnelCollaspable" runat="server" /></tr>
            </ItemTemplate>
            <FooterTemplate></table></FooterTemplate>
          </asp:Repeater>
        </td>
        <td valign="top">
          <asp:Label ID="lblError" runat="server" ForeColor="Red" />
          <asp:Panel ID="pnlPaging" runat="server">
            Page <asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="True" />
            of <asp:Label ID="lblTotalPages" runat="server" />
            | Show
            <asp:DropDownList ID="ddlPageSize" runat="server" AutoPostBack="True">
              <asp:ListItem Value="10">10</asp:ListItem>
              <asp:ListItem Value="20">20</asp:ListItem>
              <asp:ListItem Value="50">50</asp:ListItem>
            </asp:DropDownList>
            per page | <asp:Label ID="lblResultCount" runat="server" /> projects
            | Sort by
            <asp:DropDownList ID="ddlDgSort" runat="server" AutoPostBack="True">
              <asp:ListItem Value="P.ProjectID">Project ID</asp:ListItem>
              <asp:ListItem Value="Title">Title</asp:ListItem>
              <asp:ListItem Value="Client">Client</asp:ListItem>
              <asp:ListItem Value="LKPT.Description">Type</asp:ListItem>
              <asp:ListItem Value="LKPS.Description">Status</asp:ListItem>
            </asp:DropDownList>
            <asp:DropDownList ID="ddlDgSortDir" runat="server" AutoPostBack="True">
              <asp:ListItem Value=" ASC">Ascending</asp:ListItem>
              <asp:ListItem Value=" DESC">Descending</asp:ListItem>
            </asp:DropDownList>
            |
            <asp:LinkButton ID="FirstPage" runat="server" Text="First" />
            <asp:LinkButton ID="PrevPage" runat="server" Text="Prev" />
            <asp:LinkButton ID="NextPage" runat="server" Text="Next" />
            <asp:LinkButton ID="LastPage" runat="server" Text="Last" />
          </asp:Panel>
          <asp:Repeater ID="rptProjects" runat="server">
            <HeaderTemplate>
              <table border="1" width="100%">
                <tr>
                  <td id="tdHeader1" runat="server" colspan="8"><b>Projects</b></td>
                  <td><igw:RedirectLinkButton ID="lbnXLDownload" runat="server" Text="Excel" URL="PLDownload.aspx" /></td>
                </tr>
                <tr>
                  <th>ID</th><th>Title</th><th>Client</th><th>Type</th><th>Status</th><th>Tasks overdue/open</th><th>Next event</th>
                  <asp:Repeater ID="rptODHeader" runat="server">
                    <ItemTemplate><th><%# Server.HtmlEncode(Eval("FieldName") & "") %></th></ItemTemplate>
                  </asp:Repeater>
                  <th>My role</th><th>&nbsp;</th>
                </tr>
                <tr><td id="tdHeader2" runat="server" colspan="7">&nbsp;</td></tr>
            </HeaderTemplate>
            <ItemTemplate>
                <tr>
                  <td><a href='PJTViewer.htm?PID=<%# Server.UrlEncode(Eval("ProjectID") & "") %>' target="_blank"><%# Server.HtmlEncode(Eval("ProjectID") & "") %></a></td>
                  <td><%# Server.HtmlEncode(Eval("Title") & "") %><br /><small><%# Server.HtmlEncode(Eval("Remarks") & "") %></small></td>
                  <td><%# Server.HtmlEncode(Eval("Client") & "") %></td>
                  <td><%# Server.HtmlEncode(Eval("PType") & "") %></td>
                  <td><%# Server.HtmlEncode(Eval("PStatus") & "") %></td>
                  <td><igw:RedirectLinkButton ID="lbnOD" runat="server" Text="0" URL='<%# "PJTViewer.htm?PID=" & Server.UrlEncode(Eval("ProjectID") & "") %>' IsPopup="True" PWidth="800" PHeight="650" /><igw:RedirectLinkButton ID="lbnAT" runat="server" Text="/0" URL='<%# "PJTViewer.htm?PID=" & Server.UrlEncode(Eval("ProjectID") & "") %>' IsPopup="True" PWidth="800" PHeight="650" /></td>
                  <td><igw:RedirectLinkButton ID="lbnEvent" runat="server" Text="(nil)" URL='<%# "PJTViewer.htm?PID=" & Server.UrlEncode(Eval("ProjectID") & "") %>' IsPopup="True" PWidth="800" PHeight="650" /><asp:Literal ID="litEventDate" runat="server" /></td>
                  <asp:Literal ID="litOD" runat="server" />
                  <td><asp:Literal ID="litMyRole" runat="server" /></td>
                  <td>
                    <asp:LinkButton ID="lbnDuplicate" runat="server" Text="Duplicate" CommandName="Duplicate" CommandArgument='<%# Eval("ProjectID") %>' Visible='<%# (Eval("CanEdit") & "") <> "" %>' />
                    <asp:LinkButton ID="lbnDelete" runat="server" Text="Delete" CommandName="Delete" CommandArgument='<%# Eval("ProjectID") %>' Visible='<%# (Eval("CanSec") & "") <> "" %>' OnClientClick="return confirm('Delete this project?');" />
                  </td>
                </tr>
            </ItemTemplate>
            <FooterTemplate>
              </table>
            </FooterTemplate>
          </asp:Repeater>
        </td>
      </tr>
    </table>
    <input type="hidden" id="hShowDetails" runat="server" value="1" />
    <input type="hidden" id="hRefresh" runat="server" value="0" />
    <input type="hidden" id="hStatus" runat="server" />
  </form>
</body>
</html>
