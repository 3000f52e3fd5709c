<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="PJTStatus.aspx.vb" Inherits="iProject.PJTStatus" %>
<!DOCTYPE html>
<html>
<head>
  <title>Project stage</title>
  <ic:SkinResource ID="sr1" runat="server" />
</head>
<body>
  <form id="form1" method="post" runat="server">
    <telerik:RadStyleSheetManager ID="RadStyleSheetManager2" runat="server" />
    <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
    <h3>Stage <asp:LinkButton ID="lbnRefresh" runat="server" Text="Refresh" CausesValidation="False" /></h3>
    <asp:Label ID="lblErrMsg" runat="server" ForeColor="Red" />
    <table>
      <tr>
        <td>Stage</td>
        <td>
          <ic:iDropDownList ID="ddlPJTStatus" runat="server" AutoPostBack="True"
            SQLString="SELECT LookupKey, Description FROM tblPJTLookup WHERE LookupCat = N'Status' ORDER BY DispOrder" />
        </td>
      </tr>
      <tr><td>Date</td><td><telerik:RadDateTimePicker ID="dtpStatus" runat="server" /></td></tr>
      <tr><td>Remarks</td><td><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" Columns="50" /></td></tr>
    </table>

    <p><asp:Label ID="lblRelRecords" runat="server" /></p>
    <p>
      <ic:iDropDownList ID="ddlTemplates" runat="server" DataTextField="RecTitle" DataValueField="RecID" />
      <asp:Button ID="btnNew" runat="server" Text="New" CausesValidation="False" />
    </p>
    <asp:GridView ID="GridViewRelRecords" runat="server" AutoGenerateColumns="False">
      <Columns>
        <asp:BoundField DataField="RecTypeDescription" HeaderText="Type" />
        <asp:BoundField DataField="RecID" HeaderText="No." />
        <asp:BoundField DataField="FinCenter" HeaderText="Centre" />
        <asp:BoundField DataField="RecDate" HeaderText="Date" DataFormatString="{0:d MMM yyyy}" />
        <asp:BoundField DataField="RecTitle" HeaderText="Title" />
        <asp:BoundField DataField="Recipient" HeaderText="Recipient" />
        <asp:BoundField DataField="IssuedBy" HeaderText="Issued by" />
        <asp:BoundField DataField="Main_PhaseGrandTotal" HeaderText="Total" DataFormatString="{0:#,##0.00}" />
        <asp:TemplateField HeaderText="Status">
          <ItemTemplate>
            <asp:HiddenField ID="CurRecStatus" runat="server" Value='<%# Eval("Status") %>' />
            <asp:DropDownList ID="ddlStatus" runat="server" DataTextField="LookupKey" DataValueField="LookupKey" />
          </ItemTemplate>
        </asp:TemplateField>
        <asp:BoundField DataField="StatusDate" HeaderText="Status date" DataFormatString="{0:d MMM yyyy}" />
        <asp:TemplateField>
          <ItemTemplate>
            <asp:LinkButton ID="lnkView" runat="server" Text="View" CausesValidation="False" />
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" CausesValidation="False" />
            <asp:LinkButton ID="lnkEdit" runat="server" Text="Edit" CausesValidation="False" />
            <asp:LinkButton ID="lnkRevision" runat="server" Text="Revision" CausesValidation="False" />
            <asp:LinkButton ID="lnkDuplicate" runat="server" Text="Duplicate" CausesValidation="False" />
            <asp:Button ID="Gen0" runat="server" CommandName="Gen" Visible="False" CausesValidation="False" />
            <asp:Button ID="Gen1" runat="server" CommandName="Gen" Visible="False" CausesValidation="False" />
            <asp:Button ID="Gen2" runat="server" CommandName="Gen" Visible="False" CausesValidation="False" />
            <asp:Button ID="Gen3" runat="server" CommandName="Gen" Visible="False" CausesValidation="False" />
            <asp:Button ID="Gen4" runat="server" CommandName="Gen" Visible="False" CausesValidation="False" />
            <asp:Button ID="Gen5" runat="server" CommandName="Gen" Visible="False" CausesValidation="False" />
            <asp:Button ID="Gen6" runat="server" CommandName="Gen" Visible="False" CausesValidation="False" />
            <asp:Button ID="Gen7" runat="server" CommandName="Gen" Visible="False" CausesValidation="False" />
            <asp:Button ID="Gen8" runat="server" CommandName="Gen" Visible="False" CausesValidation="False" />
            <asp:Button ID="Gen9" runat="server" CommandName="Gen" Visible="False" CausesValidation="False" />
          </ItemTemplate>
        </asp:TemplateField>
      </Columns>
    </asp:GridView>

    <p>
      <ic:SingleClickConfirmationButton ID="btnUpdateSts" runat="server" Text="Update stage"
        ConfirmText="Save the stage and the status of the related records?" />
    </p>
    <p>
      <asp:Label ID="lblNotifySaveFirst" runat="server" Text="Save the stage first to send its notification." />
      <asp:Label ID="lblNotifyL" runat="server" Text="Send the " /><asp:HyperLink ID="hlNotify" runat="server" Text="notification" /><asp:Label ID="lblNotifyR" runat="server" Text=" for this stage." />
    </p>

    <h3>Stage history</h3>
    <asp:DataGrid ID="dgStatusHistory" runat="server" AutoGenerateColumns="False">
      <Columns>
        <asp:BoundColumn DataField="Status" HeaderText="Stage" />
        <asp:BoundColumn DataField="DateEffFrom" HeaderText="Date" DataFormatString="{0:d MMM yyyy hh:mm tt}" />
        <asp:BoundColumn DataField="CreatedBy" HeaderText="By" />
        <asp:BoundColumn DataField="Remarks" HeaderText="Remarks" />
      </Columns>
    </asp:DataGrid>
  </form>
</body>
</html>
