<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="PLDownload.aspx.vb" Inherits="iProject.PLDownload" %><asp:Repeater ID="rptProjects" runat="server">
<HeaderTemplate><html><head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /></head><body><table border="1">
<tr><th>Project ID</th><th>Title</th><th>Remarks</th><th>Client</th><th>Type</th><th>Status</th><th>Tasks overdue</th><th>Tasks open</th><th>Next event</th><asp:Repeater ID="rptODHeader" runat="server"><ItemTemplate><th><%# Server.HtmlEncode(Eval("FieldName") & "") %></th></ItemTemplate></asp:Repeater><th>My role</th></tr>
</HeaderTemplate>
<ItemTemplate><tr><td><%# Server.HtmlEncode(Eval("ProjectID") & "") %></td><td><%# Server.HtmlEncode(Eval("Title") & "") %></td><td><%# Server.HtmlEncode(Eval("Remarks") & "") %></td><td><%# Server.HtmlEncode(Eval("Client") & "") %></td><td><%# Server.HtmlEncode(Eval("PType") & "") %></td><td><%# Server.HtmlEncode(Eval("PStatus") & "") %></td><td><asp:Literal ID="litODT" runat="server" /></td><td><asp:Literal ID="litAT" runat="server" /></td><td><asp:Literal ID="litEvent" runat="server" /><asp:Literal ID="litEventDate" runat="server" /></td><asp:Literal ID="litOD" runat="server" /><td><asp:Literal ID="litMyRole" runat="server" /></td></tr>
</ItemTemplate>
<FooterTemplate></table></body></html></FooterTemplate>
</asp:Repeater>
