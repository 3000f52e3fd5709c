<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="PJTMain.aspx.vb" Inherits="iProject.PJTMain" %>
<!DOCTYPE html>
<html>
<head>
  <title>Project details</title>
  <link rel="stylesheet" type="text/css" href="../Skins/Default/Style.css" />
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <input type="hidden" id="hHaveChanged" runat="server" value="0" />
    <input type="hidden" id="hScript" runat="server" />
    <input type="hidden" id="hTypeChanged" runat="server" />
    <input type="hidden" id="hfCRoleID" runat="server" />
    <input type="hidden" id="hfCPersonID" runat="server" />
    <asp:Label ID="lblError" runat="server" ForeColor="Red" />

    <h3>Project</h3>
    <table>
      <tr><td>Title</td><td><asp:TextBox ID="txtTitle" runat="server" Width="300" /></td></tr>
      <tr>
        <td>Type</td>
        <td>
          <ic:iDropDownList ID="ddlType" runat="server"
            SQLString="SELECT LookupKey, Description FROM tblPJTLookup WHERE LookupCat = N'ProjectType' ORDER BY DispOrder" />
        </td>
      </tr>
      <tr><td>Status</td><td><asp:Label ID="lblStatus" runat="server" /></td></tr>
      <tr><td>Remarks</td><td><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" Columns="50" /></td></tr>
      <tr>
        <td>&nbsp;</td>
        <td>
          <asp:Button ID="btnSave" runat="server" Text="Save" />
          <input type="reset" id="btnRevert" runat="server" value="Revert" />
        </td>
      </tr>
    </table>

    <h3>Client</h3>
    <table>
      <tr><td>Name</td><td><asp:Label ID="lblCustName" runat="server" /> <asp:LinkButton ID="btnMoreInfo" runat="server" Text="More info" CausesValidation="False" /></td></tr>
      <tr><td>Mobile</td><td><asp:Label ID="lblCustMobile" runat="server" /></td></tr>
      <tr><td>Tel</td><td><asp:Label ID="lblCustTel" runat="server" /></td></tr>
      <tr><td>Email</td><td><asp:Label ID="lblCustEmail" runat="server" /></td></tr>
    </table>

    <h3>Communication</h3>
    <asp:RadioButtonList ID="rblPJTComType" runat="server" RepeatDirection="Horizontal">
      <asp:ListItem Value="Phone">Phone</asp:ListItem>
      <asp:ListItem Value="Email">Email</asp:ListItem>
      <asp:ListItem Value="Meeting">Meeting</asp:ListItem>
      <asp:ListItem Value="Other">Other</asp:ListItem>
    </asp:RadioButtonList>
    <asp:TextBox ID="txtPJTComms" runat="server" TextMode="MultiLine" Rows="3" Columns="60" />
    <ic:SingleClickButton ID="btnPJTCommsSave" runat="server" Text="Add note" CausesValidation="False" />
    <asp:Panel ID="pnlPJTComms" runat="server">
      <asp:Repeater ID="rptPJTComms" runat="server">
        <HeaderTemplate><table border="1" width="100%"><tr><th>Date</th><th>Subject</th><th>Note</th><th>By</th></tr></HeaderTemplate>
        <ItemTemplate>
          <tr>
            <td><%# Eval("TargetDate", "{0:d MMM yyyy HH:mm}") %></td>
            <td><%# Server.HtmlEncode(NZStr(Eval("Subject"), "")) %></td>
            <td><%# Server.HtmlEncode(NZStr(Eval("Remarks"), "")) %></td>
            <td><%# Server.HtmlEncode(NZStr(Eval("CreatedByName"), "")) %></td>
          </tr>
        </ItemTemplate>
        <FooterTemplate></table></FooterTemplate>
      </asp:Repeater>
    </asp:Panel>

    <h3>Other details</h3>
    <asp:DataGrid ID="dgField" runat="server" AutoGenerateColumns="False" DataKeyField="FullFieldName" ShowFooter="True">
      <Columns>
        <asp:TemplateColumn HeaderText="Field">
          <ItemTemplate><%# If(NZInt(Eval("SlashPos"), 0) = -1, "<b>" & Server.HtmlEncode(NZStr(Eval("FieldName"), "")) & "</b>", Server.HtmlEncode(NZStr(Eval("FieldName"), ""))) %></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="Value">
          <ItemTemplate>
            <asp:Label ID="lblData" runat="server" Visible='<%# NZStr(Eval("CanEdit"), "") = "" %>' />
            <asp:TextBox ID="txtTxt" runat="server"
              Visible='<%# NZStr(Eval("CanEdit"), "") <> "" AndAlso NZInt(Eval("FieldType"), 0) <> Global.iControls.DataField.FieldType.ftDate AndAlso NZInt(Eval("FieldType"), 0) <> Global.iControls.DataField.FieldType.ftDateTime AndAlso NZInt(Eval("FieldType"), 0) <> Global.iControls.DataField.FieldType.ftListValue AndAlso NZInt(Eval("FieldType"), 0) <> Global.iControls.DataField.FieldType.ftLongText %>' />
            <asp:TextBox ID="txtLongTxt" runat="server" TextMode="MultiLine" Rows="3" Columns="40"
              Visible='<%# NZStr(Eval("CanEdit"), "") <> "" AndAlso NZInt(Eval("FieldType"), 0) = Global.iControls.DataField.FieldType.ftLongText %>' />
            <asp:DropDownList ID="ddllv" runat="server"
              Visible='<%# NZStr(DataBinder.Eval(Container.DataItem, "CanEdit"), "") <> "" AndAlso NZInt(DataBinder.Eval(Container.DataItem, "FieldType"), 0) = Global.iControls.DataField.FieldType.ftListValue %>' />
            <telerik:RadDatePicker ID="txtDte" runat="server"
              Visible='<%# NZStr(Eval("CanEdit"), "") <> "" AndAlso NZInt(Eval("FieldType"), 0) = Global.iControls.DataField.FieldType.ftDate %>' />
            <telerik:RadDateTimePicker ID="txtDteTime" runat="server"
              Visible='<%# NZStr(Eval("CanEdit"), "") <> "" AndAlso NZInt(Eval("FieldType"), 0) = Global.iControls.DataField.FieldType.ftDateTime %>' />
          </ItemTemplate>
        </asp:TemplateColumn>
        <asp:BoundColumn DataField="FieldType" Visible="False" />
      </Columns>
    </asp:DataGrid>
    <p>
      <asp:Button ID="btnFieldSave" runat="server" Text="Save details" Visible="False" />
      <asp:Button ID="btnFieldRevert" runat="server" Text="Revert details" Visible="False" CausesValidation="False" />
      <input type="button" id="btnFieldDefault" runat="server" value="Default values" visible="false" />
      <igw:RedirectButton ID="rbnAddField" runat="server" Text="Add field" Visible="False" />
    </p>
  </form>
</body>
</html>
