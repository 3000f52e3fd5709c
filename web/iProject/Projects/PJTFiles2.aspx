<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="PJTFiles2.aspx.vb" Inherits="iProject.PJTFiles2" %>
<!DOCTYPE html>
<html>
<head>
  <title>Project files</title>
  <link rel="stylesheet" type="text/css" href="../Skins/Default/Style.css" />
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <h3>Files</h3>
    <asp:Label ID="lblError" runat="server" ForeColor="Red" />
    <p style="color: red"><asp:Literal ID="litInvErr" runat="server" /><asp:Literal ID="litRecID" runat="server" /></p>
    <div id="attach" runat="server">
      Attach a file: <ikb:QuickAttachFile ID="qafAdd" runat="server" />
    </div>
    <asp:DataGrid ID="dgFiles" runat="server" AutoGenerateColumns="False">
      <Columns>
        <asp:TemplateColumn HeaderText="File">
          <ItemTemplate>
            <asp:LinkButton ID="lbnDownload" runat="server" CommandName="Download" CommandArgument='<%# Eval("FileID") %>'
              Text='<%# Server.HtmlEncode(NZStr(Eval("FileName"), "")) %>' CausesValidation="False" />
          </ItemTemplate>
        </asp:TemplateColumn>
        <asp:BoundColumn DataField="Details" HeaderText="Details" />
        <asp:BoundColumn DataField="Version" HeaderText="Version" />
        <asp:BoundColumn DataField="FileSize" HeaderText="Size" />
        <asp:BoundColumn DataField="CreatedDate" HeaderText="Uploaded" DataFormatString="{0:d MMM yyyy HH:mm}" />
        <asp:BoundColumn DataField="DName" HeaderText="Downloads" />
        <asp:TemplateColumn HeaderText="New version">
          <ItemTemplate><ikb:QuickAttachFile ID="qafUpdate" runat="server" InfoID='<%# NZInt(Eval("InfoID"), 0) %>' /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn>
          <ItemTemplate>
            <asp:LinkButton ID="lbnDelete" runat="server" CommandName="Delete" CommandArgument='<%# NZStr(Eval("InfoID"), "") & "|" & NZStr(Eval("FileID"), "") %>'
              Text="Delete" CausesValidation="False" OnClientClick="return confirm('Delete this file?');" />
          </ItemTemplate>
        </asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
  </form>
</body>
</html>
