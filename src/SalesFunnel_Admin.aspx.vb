' Shows a funnel of project counts per status lookup entry, drawing each count as a bar that links
' to a listing. On the first request, Page_Load reads the funnel type from the query string into
' ViewState, fills the project-type and staff drop-downs, and calls LoadData. Every later filter
' change or button click calls LoadData again. LoadData builds one SQL string from the type, the
' project type or text filter, the selected staff and the current login, then binds the rows to
' the repeater. ItemDataBound scales each bar against the largest per-status count and builds a
' popup link that carries the same filters.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class SalesFunnel_Admin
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
                ' Enum.Parse throws if the decoded value is not a FunnelType member name or
                ' number. The type is kept in ViewState so LoadData and ItemDataBound can read it
                ' on postbacks.
                ViewState("Type") = [Enum].Parse(GetType(iProject.FunnelType), Web.HttpUtility.UrlDecode(Request.QueryString("Type")))
            Else
                ViewState("Type") = FunnelType.Sales
            End If
            ddlProjectType.ConnectionString = ConnStr
            ddlProjectType.Populate(True, "All", "")
            Select Case CType(ViewState("Type"), FunnelType)
                Case FunnelType.Productions
                    lblStaffs.Text = "Staffs"
                    ' For Productions, the list holds anyone with a role on a project's main job
                    ' (Job = ''). The condition from getTypeCond is appended against lookup alias
                    ' L.
                    ddlStaffs.SQLString = "SELECT DISTINCT LoginID, DisplayName FROM vwPJTProjectRoles R INNER JOIN tblPJTProjects P ON P.ProjectID = R.ProjectID AND R.Job = '' AND LoginID IS NOT NULL INNER JOIN tblPJTLookup L ON L.LookupKey = P.Status AND L.LookupCat = 'Status'" & getTypeCond(CType(ViewState("Type"), FunnelType), "L", False) & " ORDER BY DisplayName"
                Case Else
                    lblStaffs.Text = "Sales Person"
                    ' Other funnel types only list people whose role type key starts with SalesP.
                    ddlStaffs.SQLString = "SELECT DISTINCT LoginID, DisplayName FROM vwPJTProjectRoles R INNER JOIN tblPJTProjects P ON P.ProjectID = R.ProjectID AND R.Job = '' AND RoleTypeKey LIKE 'SalesP%' AND LoginID IS NOT NULL INNER JOIN tblPJTLookup L ON L.LookupKey = P.Status AND L.LookupCat = 'Status'" & getTypeCond(CType(ViewState("Type"), FunnelType), "L", False) & " ORDER BY DisplayName"
            End Select
            ddlStaffs.ConnectionString = ConnStr
            ddlStaffs.Populate(True, "All", "")
            ' Pressing Enter in the filter box clicks btnFilter and returns false, so the browser
            ' does not also submit the form by default.
            txtFilter.Attributes("onkeydown") = "if (event.keyCode == 13) {document.getElementById('btnFilter').click();return false;}"
            LoadData()
        End If
    End Sub
    Private Sub LoadData()
        Dim strSQL As String, strJobTypeCond As String, strInnerJoinTblAlternative As String, strSecurityCond As String, strRoleTypeCond As String
        Dim strStaffsFilter As String, strModNameCond As String = String.Empty
        strJobTypeCond = getTypeCond(CType(ViewState("Type"), FunnelType), "L", False)
        ' Non-production funnels restrict role joins to sales roles and security rows to the Sales
        ' module. Productions uses the iProject module and leaves strRoleTypeCond as Nothing,
        ' which concatenates as empty text.
        If CInt(ViewState("Type")) <> FunnelType.Productions Then
            strRoleTypeCond = " AND R.RoleType LIKE 'SalesP%'"
            strModNameCond = " AND ModName = " & SQLQuotes("Sales", DBType.DBStringN)
        Else
            strModNameCond = " AND ModName = " & SQLQuotes("iProject", DBType.DBStringN)
        End If
        If Len(ddlStaffs.SelectedValue) > 0 Then _
            strStaffsFilter = iContact.iContact.GenerateRolecipientString2(CInt(ddlStaffs.SelectedValue), "RoleID", -1, Nothing)
        strInnerJoinTblAlternative = String.Empty : strSecurityCond = String.Empty
        ' When a staff member is selected, the inner join keeps only projects where that person
        ' holds a matching role on the main job.
        If modData.NZInt(ddlStaffs.SelectedValue, 0) > 0 Then
            strInnerJoinTblAlternative = " INNER JOIN tblPJTProjectRoles R ON P.ProjectID = R.ProjectID AND R.Job = J.Job" & strRoleTypeCond & " AND " & iContact.iContact.GenerateRolecipientString2(CInt(ddlStaffs.SelectedValue), "R.RoleID", -1, Nothing)
        End If
        ' Unless the selected staff value equals the current login, two left joins are added. One
        ' finds security rows granting the current login RW access, and the other finds the
        ' current login's own role. strSecurityCond then keeps projects that match either join.
        If modData.NZInt(ddlStaffs.SelectedValue, 0) <> IGWebAppSecure.Main.GetCurrentLoginID() Then
            strInnerJoinTblAlternative = strInnerJoinTblAlternative & " LEFT OUTER JOIN tblPJTProjectSecurity S ON P.ProjectID = S.ProjectID" & strModNameCond & " AND Permission = " & IGWebAppSecure.Permission.RW & " AND " & IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID, "Target") & " LEFT OUTER JOIN tblPJTProjectRoles MyRole ON P.ProjectID = MyRole.ProjectID AND MyRole.Job = J.Job" & Replace(strRoleTypeCond, "R.RoleType", "MyRole.RoleType") & " AND " & iContact.iContact.GetRolecipientString2("MyRole.RoleID", -1)
            strSecurityCond = " AND (S.ProjectID IS NOT NULL OR MyRole.ProjectID IS NOT NULL)"
        End If
        ' The MaxCount subquery repeats the same filters, counts distinct projects per status and
        ' takes the largest count, with ISNULL giving 0 when there are no groups. The outer query
        ' right-joins the status lookup so that every status appears, including those with a count
        ' of 0. A selected project type is matched exactly; otherwise the text is matched as a
        ' prefix of the type description.
        strSQL = "SELECT Count(DISTINCT P.ProjectID) AS ProjectCount, L.LookupKey as StatusKey, L.Description as Status, " & _
                "(SELECT ISNULL(MAX(MaxCount),0) FROM (SELECT DISTINCT COUNT(DISTINCT P.ProjectID) AS MaxCount FROM tblPJTProjects P INNER JOIN tblPJTProjectJobs J ON P.ProjectID = J.ProjectID AND Job = ''" & IIf(Len(ddlProjectType.SelectedValue) > 0, " AND Type = " & SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN), IIf(Len(txtFilter.Text) > 0, " INNER JOIN tblPJTLookup LKPT ON J.Type = LKPT.LookupKey AND LKPT.LookupCat = N'ProjectType' AND LKPT.Description LIKE " & SQLQuotes(txtFilter.Text & "%", DBType.DBStringN), "")) & strInnerJoinTblAlternative & " INNER JOIN tblPJTLookup L ON P.Status = L.LookupKey WHERE L.LookupCat = 'Status'" & strSecurityCond & strJobTypeCond & " GROUP BY Status) MC) AS MaxCount " & _
                "FROM tblPJTProjects P INNER JOIN tblPJTProjectJobs J ON P.ProjectID = J.ProjectID AND J.Job = '' " & IIf(Len(ddlProjectType.SelectedValue) > 0, " AND Type = " & SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN), IIf(Len(txtFilter.Text) > 0, " INNER JOIN tblPJTLookup LKPT ON J.Type = LKPT.LookupKey AND LKPT.LookupCat = N'ProjectType' AND LKPT.Description LIKE " & SQLQuotes(txtFilter.Text & "%", DBType.DBStringN), "")) & strInnerJoinTblAlternative & " RIGHT OUTER JOIN tblPJTLookup L ON P.Status = L.LookupKey" & strSecurityCond & " WHERE L.LookupCat = 'Status'" & strJobTypeCond & " GROUP BY L.LookupKey, L.Description, L.DispOrder ORDER BY L.DispOrder"
        Dim dt As New DataTable
        ' The repeater is bound only when ExecSQLDR returns a positive value.
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            rptSalesFunnel.DataSource = dt
            rptSalesFunnel.DataBind()
        End If
    End Sub

    Private Sub ddlProjectType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlProjectType.SelectedIndexChanged
        ' The text filter is shown only when All project types is selected, because LoadData
        ' ignores txtFilter whenever a type is chosen.
        lblFilter.Visible = Len(ddlProjectType.SelectedValue) = 0
        txtFilter.Visible = lblFilter.Visible
        btnFilter.Visible = lblFilter.Visible
        LoadData()
    End Sub

    Private Sub ddlSalesPersons_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlStaffs.SelectedIndexChanged
        LoadData()
    End Sub
    Private Sub rptSalesTunnel_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptSalesFunnel.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim nwProgressW As Decimal
            If modData.NZInt(e.Item.DataItem("MaxCount"), 0) <> 0 Then
                ' Width is count / max * 95 + 5, so an empty status still shows a 5% bar. For
                ' example, 3 of a maximum of 12 gives 0.25 * 95 + 5 = 28.75%.
                nwProgressW = CDec((modData.NZInt(e.Item.DataItem("ProjectCount"), 0) / modData.NZInt(e.Item.DataItem("MaxCount"), 0)) * 95 + 5)
            Else
                nwProgressW = 5
            End If
            Dim litFunnelRow As System.Web.UI.WebControls.Literal = e.Item.FindControl("litFunnelRow")
            ' The link opens PJTListing(Admin).aspx for Productions or SalesListing(Admin).aspx
            ' otherwise. It passes the type, project type, text filter and status key, plus LID
            ' when a staff member is chosen. The trailing return false stops navigation to #.
            litFunnelRow.Text = "<a href=" & """" & "#" & """" & " class=""FunnelRow"" style=""width:100%"" onclick=""" & _
                IGWebAppSecure.Main.JSPopupWindowCall(IIf(CInt(ViewState("Type")) = FunnelType.Productions, "PJT", "Sales") & "Listing(Admin).aspx?Type=" & ViewState("Type") & "&PJType=" & ScriptQuotes(Server.UrlEncode(ddlProjectType.SelectedValue)) & "&PJTypeF=" & ScriptQuotes(Server.UrlEncode(txtFilter.Text)) & "&Status=" & ScriptQuotes(Server.UrlEncode(e.Item.DataItem("StatusKey"))) & IIf(Len(ddlStaffs.SelectedValue) > 0, "&LID=" & ddlStaffs.SelectedValue, ""), "_parent", 0, 0, True, True, True, True) & _
                "return false;""" & ">" & _
                "<div style=""Width:" & nwProgressW & "%;"">" & _
                modData.NZInt(e.Item.DataItem("ProjectCount"), 0) & _
                "</div></a>"
        End If
    End Sub

    ''' <summary>
    ''' Runs LoadData again so the typed prefix filter takes effect.
    ''' </summary>
    Private Sub btnFilter_Click(sender As Object, e As EventArgs) Handles btnFilter.Click
        LoadData()
    End Sub
End Class
