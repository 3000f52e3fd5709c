<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SalesListing_Admin_2.aspx.vb" Inherits="iProject.SalesListing_Admin_2" %>
<!DOCTYPE html>
<html>
<head runat="server">
  <title>Sales and projects</title>
  <telerik:RadStyleSheetManager ID="RadStyleSheetManager1" runat="server" />
  <ic:SkinResource ID="sr1" runat="server" />
  <script type="text/javascript">
    // Shows a message the server registers (column configuration problems).
    function ajaxError(msg) { alert(msg); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
    <h2>Sales and projects</h2>
    <p>
      <igw:RedirectLinkButton ID="rlbnNewSale" runat="server" Text="New sale" URL="NewProject.aspx?PType=Sales" IsPopup="True" PWidth="700" PHeight="530" />
      <igw:RedirectLinkButton ID="rlbnNewProj" runat="server" Text="New project" URL="NewProject.aspx?PType=Project" IsPopup="True" PWidth="800" PHeight="480" />
    </p>
    <asp:Label ID="lblError" runat="server" ForeColor="Red" />
    <telerik:RadSplitter ID="rspSales" runat="server" Width="100%">
      <telerik:RadPane ID="rpCategory" runat="server" Width="220px">
        <ipj:ItemEnabledRadioButtonList ID="rblViewType" runat="server" AutoPostBack="True">
          <asp:ListItem Value="1" Enabled="False">Admin</asp:ListItem>
          <asp:ListItem Value="2" Enabled="False">Team</asp:ListItem>
          <asp:ListItem Value="3" Enabled="False">My projects</asp:ListItem>
        </ipj:ItemEnabledRadioButtonList>
        <telerik:RadTreeView ID="rtvSnP" runat="server" />
      </telerik:RadPane>
      <telerik:RadSplitBar ID="RadSplitBar1" runat="server" />
      <telerik:RadPane ID="rpDetails" runat="server">
        <asp:Label ID="lblNoRecords" runat="server" ForeColor="Red" />
        <asp:Panel ID="pnlFilter" runat="server">
          Type:
          <ic:iDropDownList ID="ddlPjtType" runat="server"
            SQLString="SELECT N'All' AS LookupKey, N'All' AS Description, -1000 AS DispOrder UNION ALL SELECT LookupKey, Description, DispOrder FROM tblPJTLookup WHERE LookupCat = N'ProjectType' ORDER BY DispOrder" />
          Stage:
          <ic:iDropDownList ID="ddlPjtStatus" runat="server"
            SQLString="SELECT N'All' AS ItemKey, N'All' AS Description, 0 AS ItemID UNION ALL SELECT ItemKey, Description, ItemID FROM tblPJTProjectStages ORDER BY ItemID" />
          ID, client or title:
          <asp:TextBox ID="txtPjtDetails" runat="server" />
          Sort by
          <ic:iDropDownList ID="ddlDgSort" runat="server"
            SQLString="SELECT N'ProjectID' AS SortCol, N'Project ID' AS SortName UNION ALL SELECT N'Title', N'Title' UNION ALL SELECT N'Client', N'Client' UNION ALL SELECT N'Status', N'Stage' UNION ALL SELECT N'EstSaleClosure', N'Closure' UNION ALL SELECT N'CreatedDate', N'Created'" />
          <asp:DropDownList ID="ddlDgSortDir" runat="server">
            <asp:ListItem Value=" ASC">Ascending</asp:ListItem>
            <asp:ListItem Value=" DESC">Descending</asp:ListItem>
          </asp:DropDownList>
          <asp:LinkButton ID="btnRefresh2" runat="server" Text="Refresh" />
          <asp:LinkButton ID="btnExport" runat="server" Text="Export CSV" />
        </asp:Panel>
        <asp:Panel ID="pnlPaging" runat="server">
          <asp:LinkButton ID="FirstPage" runat="server" Text="First" />
          <asp:LinkButton ID="PrevPage" runat="server" Text="Prev" />
          <asp:LinkButton ID="NextPage" runat="server" Text="Next" />
          <asp:LinkButton ID="LastPage" runat="server" Text="Last" />
          | Page <asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="True" />
          of <asp:Label ID="lblTotalPages" runat="server" />
          | Show
          <asp:DropDownList ID="ddlPageSize" runat="server" AutoPostBack="True">
            <asp:ListItem Value="10">10</asp:ListItem>
            <asp:ListItem Value="20">20</asp:ListItem>
            <asp:ListItem Value="50">50</asp:ListItem>
          </asp:DropDownList>
          per page
        </asp:Panel>
        <FarPoint:FpSpread ID="fpsProjects" runat="server" />
      </telerik:RadPane>
    </telerik:RadSplitter>
    <input type="hidden" id="hRefresh" runat="server" />
    <input type="hidden" id="hSelected" runat="server" />
  </form>
</body>
</html>
