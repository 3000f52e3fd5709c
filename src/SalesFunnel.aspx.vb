' Shows a sales or production funnel with one bar per project status, each bar sized against the
' busiest status and linked to a listing of that status's projects. The funnel type is read from
' the query string on first load and kept in ViewState, so postbacks and link building reuse it.
' LoadData builds and runs the count query. The dropdown change and the filter button both rerun
' it, and ItemDataBound turns each row into a scaled link.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class SalesFunnel
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Not IsPostBack Then
            If Len(Request.QueryString("Type")) > 0 Then
                ' Enum.Parse accepts a member name or number after URL decoding and throws on
                ' anything else.
                ViewState("Type") = [Enum].Parse(GetType(FunnelType), HttpUtility.UrlDecode(Request.QueryString("Type")))
            Else
                ViewState("Type") = FunnelType.Sales
            End If
            ddlProjectType.ConnectionString = ConnStr
            ' The first item is "All" with an empty value, which LoadData treats as no project
            ' type restriction.
            ddlProjectType.Populate(True, "All", "")
            ' Pressing Enter in the filter box clicks the filter button in the browser and cancels
            ' the default submit.
            txtFilter.Attributes("onkeydown") = "if (event.keyCode == 13) {document.getElementById('btnFilter').click();return false;}"
            LoadData()
        End If
    End Sub
    Private Sub LoadData()
        Dim sSQL As String = ""
        ' This is the extra status condition for the funnel type, appended after each WHERE on the
        ' lookup alias L.
        Dim sFunnelCnd As String = getTypeCond(ViewState("Type"), "L", False)

        ' The correlated subquery gives MaxCount, the largest per-status count under the same
        ' filters, so every row carries the value its bar is scaled against.
        sSQL = "SELECT Count(DISTINCT P.ProjectID) AS ProjectCount, L.LookupKey as StatusKey, L.Description as Status," & _
               " (SELECT ISNULL(MAX(MaxCount),0) FROM (SELECT DISTINCT COUNT(DISTINCT P.ProjectID) AS MaxCount " & _
               "FROM tblPJTProjects P INNER JOIN tblPJTProjectJobs JS ON P.ProjectID = JS.ProjectID AND Job = ''" & _
               IIf(Len(ddlProjectType.SelectedValue) > 0, " AND Type = " & SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN), _
               IIf(Len(txtFilter.Text) > 0, " INNER JOIN tblPJTLookup LKPT ON JS.Type = LKPT.LookupKey AND LKPT.LookupCat = N'ProjectType' AND LKPT.Description LIKE " & SQLQuotes(txtFilter.Text & "%", DBType.DBStringN), ""))
        sSQL += " INNER JOIN tblPJTProjectRoles R ON P.ProjectID = R.ProjectID AND R.Job = JS.Job AND " & iContact.GetRolecipientString2("RoleID", -1) & _
                " INNER JOIN tblPJTLookup L ON P.Status = L.LookupKey WHERE L.LookupCat = 'Status'" & sFunnelCnd & _
                " GROUP BY Status) MC) AS MaxCount "
        sSQL += "FROM tblPJTProjects P INNER JOIN tblPJTProjectJobs JS ON P.ProjectID = JS.ProjectID AND JS.Job = '' " & _
                IIf(Len(ddlProjectType.SelectedValue) > 0, " AND Type = " & SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN), _
                IIf(Len(txtFilter.Text) > 0, " INNER JOIN tblPJTLookup LKPT ON JS.Type = LKPT.LookupKey AND LKPT.LookupCat = N'ProjectType' AND LKPT.Description LIKE " & SQLQuotes(txtFilter.Text & "%", DBType.DBStringN), ""))
        sSQL += " INNER JOIN tblPJTProjectRoles R ON P.ProjectID = R.ProjectID AND R.Job = JS.Job AND " & iContact.GetRolecipientString2("RoleID", -1) & _
                " RIGHT OUTER JOIN tblPJTLookup L ON P.Status = L.LookupKey WHERE L.LookupCat = 'Status'" & sFunnelCnd & _
                " GROUP BY L.LookupKey, L.Description, L.DispOrder ORDER BY L.DispOrder"


        Dim dt As DataTable
        dt = New DataTable
        If ExecSQLDR(sSQL, dt, 240, False, "") > 0 Then
            rptSalesFunnel.DataSource = dt
            rptSalesFunnel.DataBind()
        End If

    End Sub
    Private Sub ddlProjectType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlProjectType.SelectedIndexChanged
        ' The text filter is shown only while All is selected, matching the query, which ignores
        ' it once a type is chosen.
        lblFilter.Visible = (Len(ddlProjectType.SelectedValue) = 0)
        txtFilter.Visible = lblFilter.Visible
        btnFilter.Visible = lblFilter.Visible
        LoadData()
    End Sub

    Private Sub rptSalesTunnel_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptSalesFunnel.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim percent As Decimal
            ' A zero MaxCount would divide by zero, so the bar falls back to the 5% minimum.
            If NZInt(e.Item.DataItem("MaxCount"), 0) <> 0 Then
                ' The count is scaled to between 5% and 100%. For example, 3 projects against a
                ' maximum of 12 gives 3 / 12 * 95 + 5 = 28.75%.
                percent = (NZInt(e.Item.DataItem("ProjectCount"), 0) / NZInt(e.Item.DataItem("MaxCount"), 0)) * 95 + 5
            Else
                percent = 5
            End If
            Dim litFunnelRow As Literal = e.Item.FindControl("litFunnelRow")
            ' Production funnels open PJTListing.aspx and others open SalesListing.aspx, in a
            ' popup aimed at the parent frame. The trailing return false stops the # link from
            ' navigating.
            litFunnelRow.Text = "<a href=""#"" class=""FunnelRow"" style=""width:100%"" onclick=""" & IGWebAppSecure.Main.JSPopupWindowCall(IIf(CType(ViewState("Type"), FunnelType) = FunnelType.Productions, "PJT", "Sales") & "Listing.aspx?Type=" & ViewState("Type") & "&PJType=" & ScriptQuotes(Server.UrlEncode(ddlProjectType.SelectedValue)) & _
                                                                                                "&PJTypeF=" & ScriptQuotes(Server.UrlEncode(txtFilter.Text)) & _
                                                                                                "&Status=" & ScriptQuotes(Server.UrlEncode(e.Item.DataItem("StatusKey"))), "_parent", 0, 0, True, True, True, True) & "return false;"">" & _
                                "<div style=""Width:" & percent & "%;"">" & NZInt(e.Item.DataItem("ProjectCount"), 0) & "</div></a>"
        End If
    End Sub

    Private Sub btnFilter_Click(sender As Object, e As EventArgs) Handles btnFilter.Click
        LoadData()
    End Sub
End Class
