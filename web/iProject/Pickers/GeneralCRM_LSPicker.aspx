<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="GeneralCRM_LSPicker.aspx.vb" Inherits="iProject.LSPicker" %>
<!DOCTYPE html>
<html>
<head>
  <title>Search projects</title>
  <script type="text/javascript">
    // Shows the Search tab ('S') or the List tab ('L') and remembers it in hSTabLink.
    function ShowTab(t) {
      document.getElementById('hSTabLink').value = t;
      document.getElementById('pnSearch').style.display = (t == 'L') ? 'none' : '';
      document.getElementById('pnList').style.display = (t == 'L') ? '' : 'none';
      return false;
    }
    // Hide/Show button: folds the search bar to one line (and its frame in Search.aspx) or opens it again.
    function ChangeDisplay(btn) {
      var show = (btn.value == 'Show'), f = window.parent.document.getElementById('frmTop');
      document.getElementById('pnTabs').style.display = show ? '' : 'none';
      if (show) {
        ShowTab(document.getElementById('hSTabLink').value);
      } else {
        document.getElementById('pnSearch').style.display = 'none';
        document.getElementById('pnList').style.display = 'none';
      }
      btn.value = show ? 'Hide' : 'Show';
      if (f) f.style.height = show ? '' : '39px';
    }
  </script>
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <input type="hidden" id="hSTabLink" runat="server" value="S" />
    <input type="hidden" id="hCSID" runat="server" />
    <input type="hidden" id="hCLID" runat="server" />
    <asp:Button ID="btnViewTog" runat="server" Text="Hide" CausesValidation="False" />
    <asp:Panel ID="pnTabs" runat="server">
      <asp:LinkButton ID="lbnSearch" runat="server" Text="Search" CausesValidation="False" OnClientClick="return ShowTab('S');" />
      | <asp:LinkButton ID="lbnList" runat="server" Text="List" CausesValidation="False" OnClientClick="return ShowTab('L');" />
      | <asp:LinkButton ID="lbnSetDefault" runat="server" Text="Set as default" CausesValidation="False" />
      | <asp:CheckBox ID="cbxAHide" runat="server" Text="Hide this bar after a search" />
    </asp:Panel>
    <asp:Panel ID="pnSearch" runat="server">
      <table>
        <tr>
          <td>
            <ic:iDropDownList ID="ddlSearch1" runat="server" DataValueField="v" DataTextField="t"
              SQLString="SELECT v, t FROM (SELECT 1 AS o, N'tlk|vwPJTProjects.ProjectID|Title|Client' AS v, N'ID, title or client' AS t UNION ALL SELECT 2, N'tlk|vwPJTProjects.ProjectID', N'Project ID' UNION ALL SELECT 3, N'tlk|Title', N'Title' UNION ALL SELECT 4, N'tlk|Client', N'Client' UNION ALL SELECT 5, N'tpr|' + Description + N'|DisplayName|Organisation', N'Role: ' + Description FROM tblPJTLookup WHERE LookupCat = N'RType' UNION ALL SELECT 6, N'tfn|' + FieldName + N'|' + CASE WHEN FieldType = 1 THEN N'1' ELSE N'0' END, N'Field: ' + FieldName FROM tblPJTFieldNames) S ORDER BY o, t" />
          </td>
          <td><asp:TextBox ID="txtSearch1" runat="server" /></td>
        </tr>
        <tr>
          <td>
            <ic:iDropDownList ID="ddlSearch2" runat="server" DataValueField="v" DataTextField="t"
              SQLString="SELECT v, t FROM (SELECT 1 AS o, N'tlk|vwPJTProjects.ProjectID|Title|Client' AS v, N'ID, title or client' AS t UNION ALL SELECT 2, N'tlk|vwPJTProjects.ProjectID', N'Project ID' UNION ALL SELECT 3, N'tlk|Title', N'Title' UNION ALL SELECT 4, N'tlk|Client', N'Client' UNION ALL SELECT 5, N'tpr|' + Description + N'|DisplayName|Organisation', N'Role: ' + Description FROM tblPJTLookup WHERE LookupCat = N'RType' UNION ALL SELECT 6, N'tfn|' + FieldName + N'|' + CASE WHEN FieldType = 1 THEN N'1' ELSE N'0' END, N'Field: ' + FieldName FROM tblPJTFieldNames) S ORDER BY o, t" />
          </td>
          <td><asp:TextBox ID="txtSearch2" runat="server" /></td>
        </tr>
        <tr>
          <td>Title starts with</td>
          <td>
            <asp:DropDownList ID="ddlSTitleFilter" runat="server">
              <asp:ListItem Value="">All</asp:ListItem>
              <asp:ListItem>A</asp:ListItem><asp:ListItem>B</asp:ListItem><asp:ListItem>C</asp:ListItem><asp:ListItem>D</asp:ListItem>
              <asp:ListItem>E</asp:ListItem><asp:ListItem>F</asp:ListItem><asp:ListItem>G</asp:ListItem><asp:ListItem>H</asp:ListItem>
              <asp:ListItem>I</asp:ListItem><asp:ListItem>J</asp:ListItem><asp:ListItem>K</asp:ListItem><asp:ListItem>L</asp:ListItem>
              <asp:ListItem>M</asp:ListItem><asp:ListItem>N</asp:ListItem><asp:ListItem>O</asp:ListItem><asp:ListItem>P</asp:ListItem>
              <asp:ListItem>Q</asp:ListItem><asp:ListItem>R</asp:ListItem><asp:ListItem>S</asp:ListItem><asp:ListItem>T</asp:ListItem>
              <asp:ListItem>U</asp:ListItem><asp:ListItem>V</asp:ListItem><asp:ListItem>W</asp:ListItem><asp:ListItem>X</asp:ListItem>
              <asp:ListItem>Y</asp:ListItem><asp:ListItem>Z</asp:ListItem>
            </asp:DropDownList>
            Phase
            <ic:iDropDownList ID="ddlSPhaseFilter" runat="server" DataValueField="Description" DataTextField="LookupKey"
              SQLString="SELECT Description, LookupKey FROM tblPJTLookup WHERE LookupCat = N'Phase' ORDER BY DispOrder" />
          </td>
        </tr>
        <tr>
          <td colspan="2">
            <asp:RadioButtonList ID="rblSearchOptions" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
              <asp:ListItem Value="1" Selected="True">New search</asp:ListItem>
              <asp:ListItem Value="2">Search within the results</asp:ListItem>
            </asp:RadioButtonList>
            <asp:Button ID="btnSearch" runat="server" Text="Search" />
          </td>
        </tr>
      </table>
    </asp:Panel>
    <asp:Panel ID="pnList" runat="server">
      Title starts with
      <asp:DropDownList ID="ddlLTitleFilter" runat="server" AutoPostBack="True">
        <asp:ListItem Value="">All</asp:ListItem>
        <asp:ListItem>A</asp:ListItem><asp:ListItem>B</asp:ListItem><asp:ListItem>C</asp:ListItem><asp:ListItem>D</asp:ListItem>
        <asp:ListItem>E</asp:ListItem><asp:ListItem>F</asp:ListItem><asp:ListItem>G</asp:ListItem><asp:ListItem>H</asp:ListItem>
        <asp:ListItem>I</asp:ListItem><asp:ListItem>J</asp:ListItem><asp:ListItem>K</asp:ListItem><asp:ListItem>L</asp:ListItem>
        <asp:ListItem>M</asp:ListItem><asp:ListItem>N</asp:ListItem><asp:ListItem>O</asp:ListItem><asp:ListItem>P</asp:ListItem>
        <asp:ListItem>Q</asp:ListItem><asp:ListItem>R</asp:ListItem><asp:ListItem>S</asp:ListItem><asp:ListItem>T</asp:ListItem>
        <asp:ListItem>U</asp:ListItem><asp:ListItem>V</asp:ListItem><asp:ListItem>W</asp:ListItem><asp:ListItem>X</asp:ListItem>
        <asp:ListItem>Y</asp:ListItem><asp:ListItem>Z</asp:ListItem>
      </asp:DropDownList>
      Phase
      <ic:iDropDownList ID="ddlLPhaseFilter" runat="server" AutoPostBack="True" DataValueField="Description" DataTextField="LookupKey"
        SQLString="SELECT Description, LookupKey FROM tblPJTLookup WHERE LookupCat = N'Phase' ORDER BY DispOrder" />
    </asp:Panel>
    <script type="text/javascript">
      // Opens the remembered tab, unless the bar is folded.
      if (document.getElementById('pnTabs').style.display != 'none') ShowTab(document.getElementById('hSTabLink').value || 'S');
    </script>
  </form>
</body>
</html>
