<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="TemplateSecurity.aspx.vb" Inherits="iProject.TemplateSecurity" %>
<!DOCTYPE html>
<html>
<head>
  <title>Security templates</title>
  <link rel="stylesheet" type="text/css" href="../Skins/Default/Style.css" />
  <script type="text/javascript">
    // Save As: asks for the new template name and puts it into hNewTemplateName for the postback.
    function AskTemplateName() {
      var n = prompt('Name of the new security template (at most 20 characters):', '');
      if (n == null || n == '') return false;
      document.getElementById('hNewTemplateName').value = n;
      return true;
    }
  </script>
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <h3>Security templates</h3>
    <input type="hidden" id="hNewTemplateName" runat="server" />
    <asp:Label ID="lblError" runat="server" ForeColor="Red" EnableViewState="False" />
    <p>
      Template
      <ic:iDropDownList ID="ddlSecTemplate" runat="server" AutoPostBack="True"
        SQLString="SELECT DISTINCT TemplateID FROM tblPJTTemplateSecurity ORDER BY TemplateID" />
    </p>
    <asp:DataGrid ID="dgProjectSec" runat="server" AutoGenerateColumns="False" DataKeyField="ModName" ShowHeader="False">
      <Columns>
        <asp:TemplateColumn>
          <ItemTemplate>
            <asp:DataGrid ID="dgModPermission" runat="server" AutoGenerateColumns="False" DataKeyField="Permission">
              <Columns>
                <asp:BoundColumn DataField="Description" />
                <asp:TemplateColumn HeaderText="Target">
                  <ItemTemplate><igw:TargetPickerTextBox ID="txtTarget" runat="server" Text='<%# Eval("Target") %>' /></ItemTemplate>
                </asp:TemplateColumn>
              </Columns>
            </asp:DataGrid>
          </ItemTemplate>
        </asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
    <p>
      <ic:SingleClickButton ID="btnSaveTemplate" runat="server" Text="Save" CausesValidation="False" />
      <ic:SingleClickButton ID="btnSaveAsTemplate" runat="server" Text="Save as..." CausesValidation="False" OnClientClick="if (!AskTemplateName()) return false;" />
      <asp:Button ID="btnSave" runat="server" Text="Save" Visible="False" />
      <asp:Button ID="btnClose" runat="server" Text="Close" CausesValidation="False" OnClientClick="window.close(); return false;" />
    </p>
  </form>
</body>
</html>
