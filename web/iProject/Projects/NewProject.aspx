<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="insert.aspx.vb" Inherits="iProject.NewProject" %>
<!DOCTYPE html>
<html>
<head>
  <title>New project</title>
  <ic:SkinResource ID="sr1" runat="server" />
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <h2>New <asp:Label ID="lblTitle" runat="server" Text="Project" /></h2>
    <asp:Label ID="lblError" runat="server" ForeColor="Red" />
    <asp:ValidationSummary ID="vsThisPage" runat="server" ForeColor="Red" />
    <table>
      <tr>
        <td>ID</td>
        <td><asp:TextBox ID="txtID" runat="server" MaxLength="50" /> (leave empty for a new automatic ID)</td>
      </tr>
      <tr>
        <td>Title</td>
        <td>
          <asp:TextBox ID="txtTitle" runat="server" Width="300" />
          <asp:RequiredFieldValidator ID="rfvTitle" runat="server" ControlToValidate="txtTitle" ErrorMessage="Title is required." Text="*" />
        </td>
      </tr>
      <tr>
        <td>Type</td>
        <td>
          <ic:iDropDownList ID="ddlType" runat="server" AutoPostBack="True"
            SQLString="SELECT LookupKey, Description FROM tblPJTLookup WHERE LookupCat = N'ProjectType' ORDER BY DispOrder" />
        </td>
      </tr>
      <tr>
        <td>Status</td>
        <td>
          <ic:iDropDownList ID="ddlStatus" runat="server"
            SQLString="SELECT LookupKey, Description FROM tblPJTLookup WHERE LookupCat = N'Status' ORDER BY DispOrder" />
          since <telerik:RadDateTimePicker ID="txtDateEffFrom" runat="server" />
        </td>
      </tr>
    </table>
    <div id="tbSales" runat="server">
      <table>
        <tr>
          <td>Estimated value</td>
          <td>
            <asp:TextBox ID="txtEstValue" runat="server" />
            <asp:RegularExpressionValidator ID="revEstValue" runat="server" ControlToValidate="txtEstValue"
              ValidationExpression="^\s*-?\$?\s*[0-9,]*(\.[0-9]*)?\s*$" ErrorMessage="Estimated value must be a number." Text="*" />
          </td>
        </tr>
        <tr>
          <td>Drag-on sales</td>
          <td>
            <asp:TextBox ID="txtDragOnSales" runat="server" />
            <asp:RegularExpressionValidator ID="revDragOnSales" runat="server" ControlToValidate="txtDragOnSales"
              ValidationExpression="^\s*-?\$?\s*[0-9,]*(\.[0-9]*)?\s*$" ErrorMessage="Drag-on sales must be a number." Text="*" />
          </td>
        </tr>
        <tr>
          <td>Estimated closure of sale</td>
          <td>
            <telerik:RadDatePicker ID="txtClosure" runat="server" />
            <asp:CustomValidator ID="Customvalidator1" runat="server" ErrorMessage="Please enter a valid estimated closure date." Text="*" />
          </td>
        </tr>
        <tr>
          <td>Confidence</td>
          <td>
            <ic:iDropDownList ID="ddlConfidence" runat="server"
              SQLString="SELECT LookupKey, Description FROM tblPJTLookup WHERE LookupCat = N'Confidence' ORDER BY DispOrder" />
          </td>
        </tr>
        <tr>
          <td>Source</td>
          <td><asp:TextBox ID="txtSource" runat="server" /></td>
        </tr>
      </table>
    </div>
    <p>
      Remarks<br />
      <asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" Columns="60" />
    </p>

    <h3>Roles</h3>
    <asp:CustomValidator ID="cvRoles" runat="server" Display="None" ErrorMessage="Please pick a person for every required role." />
    <asp:DataGrid ID="dgRoles" runat="server" AutoGenerateColumns="False" DataKeyField="RoleTypeKey">
      <Columns>
        <asp:TemplateColumn HeaderText="Role">
          <ItemTemplate>
            <asp:Label ID="lblRoleType" runat="server" Text='<%# Eval("RoleType") %>' /><%# If(NZStr(Eval("FieldType"), "") = "REQ", " *", "") %>
            <input type="hidden" id="hFT" runat="server" value='<%# Eval("FieldType") %>' />
          </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="Person">
          <ItemTemplate>
            <ict:iContactPickerACTB ID="txtRoleID" runat="server" />
          </ItemTemplate>
        </asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>

    <h3>Other details</h3>
    <asp:DataGrid ID="dgField" runat="server" AutoGenerateColumns="False" DataKeyField="FullFieldName">
      <Columns>
        <asp:TemplateColumn HeaderText="Field">
          <ItemTemplate><%# If(Convert.IsDBNull(Eval("FullFieldName")), "<b>" & Server.HtmlEncode(NZStr(Eval("FieldName"), "")) & "</b>", Server.HtmlEncode(NZStr(Eval("FieldName"), ""))) %></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="Value">
          <ItemTemplate>
            <asp:TextBox ID="txtTxt" runat="server"
              Visible='<%# Not Convert.IsDBNull(Eval("FullFieldName")) AndAlso NZInt(Eval("FieldType"), 0) <> Global.IGWebAppSecure.FldType.DateOnly AndAlso NZInt(Eval("FieldType"), 0) <> Global.IGWebAppSecure.FldType.DateTime AndAlso NZInt(Eval("FieldType"), 0) <> Global.IGWebAppSecure.FldType.LookupValue AndAlso NZInt(Eval("FieldType"), 0) <> Global.IGWebAppSecure.FldType.LongText %>' />
            <asp:TextBox ID="txtLongTxt" runat="server" TextMode="MultiLine" Rows="3" Columns="40"
              Visible='<%# Not Convert.IsDBNull(Eval("FullFieldName")) AndAlso NZInt(Eval("FieldType"), 0) = Global.IGWebAppSecure.FldType.LongText %>' />
            <asp:DropDownList ID="ddllv" runat="server"
              Visible='<%# Not Convert.IsDBNull(DataBinder.Eval(Container.DataItem, "FullFieldName")) AndAlso NZInt(DataBinder.Eval(Container.DataItem, "FieldType"), 0) = Global.IGWebAppSecure.FldType.LookupValue %>' />
            <telerik:RadDatePicker ID="txtDte" runat="server"
              Visible='<%# Not Convert.IsDBNull(Eval("FullFieldName")) AndAlso NZInt(Eval("FieldType"), 0) = Global.IGWebAppSecure.FldType.DateOnly %>' />
            <telerik:RadDateTimePicker ID="txtDteTime" runat="server"
              Visible='<%# Not Convert.IsDBNull(Eval("FullFieldName")) AndAlso NZInt(Eval("FieldType"), 0) = Global.IGWebAppSecure.FldType.DateTime %>' />
          </ItemTemplate>
        </asp:TemplateColumn>
        <asp:BoundColumn DataField="FieldType" Visible="False" />
      </Columns>
    </asp:DataGrid>

    <p><ic:SingleClickButton ID="btnSave" runat="server" Text="Save" /></p>
  </form>
</body>
</html>
