' Lists sales projects as a paged repeater beside a "funnel" of project counts per status. On the
' first request, query-string values (Type, PJType, LID, PJTypeF, Status, PS) seed ViewState and
' the controls. LoadSideBar then builds the status counts, and LoadData builds the current page of
' projects. Every later filter, sort, salesperson, refresh, duplicate or delete action reruns
' LoadData, and usually LoadSideBar too. Only the filter state survives in ViewState and the
' controls, not the results. LoadData fills four page-level DataTables that
' rptProjects_ItemDataBound reads row by row, so they must be filled before rptProjects binds.
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports IGWebAppSecure

Public Class SalesListing_Admin
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Per-request lookup tables filled by LoadData and read in rptProjects_ItemDataBound.
    ''' dtODHeader holds the custom field columns, dtODItem their values per project, dtETItem the
    ''' next event and task counts, and dtSalesPersons the staff roles. Page fields are rebuilt on
    ''' each request, so rptProjects must not bind before LoadData runs.
    ''' </summary>
    Protected dtODHeader, dtODItem, dtSalesPersons, dtETItem As DataTable

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Cleared on every request so a message only shows for the request that set it.
        lblError.Text = ""

        If Not IsPostBack Then
            If Len(Request.QueryString("Type")) > 0 Then
                ' Enum.Parse accepts a FunnelType name or number and throws on anything else. The
                ' parsed value feeds getTypeCond in both queries and the funnel links.
                ViewState("Type") = [Enum].Parse(GetType(iProject.FunnelType), System.Web.HttpUtility.UrlDecode(Request.QueryString("Type")))
            Else
                ViewState("Type") = FunnelType.Sales
            End If

            ddlProjectType.ConnectionString = ConnStr
            ' The "All" entry has an empty value. Every later Len(ddlProjectType.SelectedValue)
            ' check treats that as "no project type filter".
            ddlProjectType.Populate(True, "All", "")
            AssignDDLValue(System.Web.HttpUtility.UrlDecode(Request.QueryString("PJType")), ddlProjectType, True, "", 0)
            ' NZInt turns a missing or non-numeric LID into 0. LID is stored only when positive,
            ' so 0 or text means no salesperson filter.
            Dim intLID As Integer = NZInt(System.Web.HttpUtility.UrlDecode(Request.QueryString("LID")), 0)
            If intLID > 0 Then
                ViewState("LID") = CStr(intLID)
            End If
            txtFilter.Text = System.Web.HttpUtility.UrlDecode(Request.QueryString("PJTypeF"))
            ' Pressing Enter in the filter box clicks the element with id btnFilter. Returning
            ' false stops the browser's own submit of the form.
            txtFilter.Attributes("onkeydown") = "if (event.keyCode == 13) {document.getElementById('btnFilter').click();return false;}"
            ' Holds the selected status key. Empty selects the "All Active" funnel row and leaves
            ' the grid on the funnel-type condition instead.
            hStatus.Value = System.Web.HttpUtility.UrlDecode(Request.QueryString("Status"))

            ' The page size is applied only when PS is a positive number. Otherwise the dropdown
            ' keeps its markup default.
            If NZInt(Request.QueryString("PS"), 0) > 0 Then
                AssignDDLValue(NZInt(Request.QueryString("PS"), 0), ddlPageSize, False, "", 0)
            End If

            ' Sidebar first, then grid. Both read the same filter controls and ViewState set just
            ' above.
            LoadSideBar()
            LoadData(DGPaging2.Paging.RegenPagingAndGrid)
        Else
            ' A nonzero hRefresh posted back forces a full reload. It is reset to 0 so the next
            ' postback does not reload again.
            If NZInt(hRefresh.Value, 0) > 0 Then
                hRefresh.Value = 0
                LoadSideBar()
                LoadData(DGPaging2.Paging.RegenPagingAndGrid)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds one funnel row per status lookup entry with its distinct project count, then prepends
    ''' an "All Active" total row and binds rptSalesFunnel.
    ''' </summary>
    Private Sub LoadSideBar()
        Dim strSQLAppend As String = String.Empty
        Dim strRepeaterSQL As String = String.Empty

        ' With a salesperson LID, only projects where that login holds a role of type SalesP%
        ' count. The recipient condition comes from GenerateRolecipientString2.
        If NZInt(ViewState("LID"), 0) > 0 Then
            strSQLAppend = " INNER JOIN tblPJTProjectRoles R ON P.ProjectID = R.ProjectID AND R.Job = J.Job AND R.RoleType LIKE N'SalesP%' AND " & iContact.iContact.GenerateRolecipientString2(ViewState("LID"), "R.RoleID", -1, Nothing)
        End If

        ' No LID reads as 0 here, so this branch runs for every list other than the current
        ' login's own. The two left joins find projects shared with the current login through
        ' tblPJTProjectSecurity (Sales, permission 4) or where it holds its own SalesP% role.
        ' strRepeaterSQL keeps only those.
        If NZInt(ViewState("LID"), 0) <> Main.GetCurrentLoginID Then
            strSQLAppend = strSQLAppend & " LEFT OUTER JOIN tblPJTProjectSecurity S ON P.ProjectID = S.ProjectID AND ModName = " & SQLQuotes("Sales", DBType.DBStringN) & " AND Permission = " & 4 & " AND " & Main.GenerateRecipientQueryStringForLoginID(Main.GetCurrentLoginID(), "Target") & " LEFT OUTER JOIN tblPJTProjectRoles MyRole ON P.ProjectID = MyRole.ProjectID AND MyRole.Job = J.Job AND MyRole.RoleType LIKE N'SalesP%' AND " & iContact.iContact.GetRolecipientString2("MyRole.RoleID", -1)
            strRepeaterSQL = " AND (S.ProjectID IS NOT NULL OR MyRole.ProjectID IS NOT NULL)"
        End If

        ' J.Job = '' picks each project's main job row. A selected project type wins over the text
        ' filter, so the two never apply together. The RIGHT OUTER JOIN keeps every status, giving
        ' Count(DISTINCT) 0 to empty ones. Because strRepeaterSQL sits in that join's ON clause,
        ' it removes projects from the counts but never drops a status row.
        Dim strSQL As String = "SELECT Count(DISTINCT P.ProjectID) AS ProjectCount, L.LookupKey as StatusKey, L.Description as Status, L.DispOrder FROM (tblPJTProjects P INNER JOIN tblPJTProjectJobs J ON P.ProjectID = J.ProjectID AND J.Job = ''" & IIf(Len(ddlProjectType.SelectedValue) > 0, " AND Type = " & SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN), IIf(Len(txtFilter.Text) > 0, " INNER JOIN tblPJTLookup LKPT ON J.Type = LKPT.LookupKey AND LKPT.LookupCat = N'ProjectType' AND LKPT.Description LIKE " & SQLQuotes(txtFilter.Text & "%", DBType.DBStringN), "")) & strSQLAppend & ") RIGHT OUTER JOIN tblPJTLookup L ON P.Status = L.LookupKey" & strRepeaterSQL & " WHERE L.LookupCat = 'Status'" & getTypeCond(ViewState("Type"), "L", True) & " GROUP BY L.LookupKey, L.Description, L.DispOrder ORDER BY L.DispOrder"

        Dim dt As New DataTable
        ExecSQLDR(strSQL, dt, 240, False, "")

        'Add 'All' category
        Dim drNew As DataRow = dt.NewRow
        ' "All Active" sums only statuses with a negative DispOrder. For example, counts 4, 2 and
        ' 7 at DispOrders -3, -2 and 5 give 6. If no status has a negative DispOrder, Compute
        ' returns DBNull.
        drNew("ProjectCount") = dt.Compute("SUM(ProjectCount)", "DispOrder < 0")
        ' The empty key matches an empty hStatus, so this row shows as selected when no status is
        ' chosen.
        drNew("StatusKey") = ""
        drNew("Status") = "All Active"
        dt.Rows.InsertAt(drNew, 0)

        ' Row count including "All Active", used as the rowspan of the collapse cell rendered with
        ' the first funnel row.
        ViewState("SFCount") = dt.Rows.Count

        rptSalesFunnel.DataSource = dt
        rptSalesFunnel.DataBind()
    End Sub

    ''' <summary>
    ''' Loads the custom field columns, then lets DGPaging2 query one page of projects. It then
    ''' fetches events, task counts, field values and staff for just that page's IDs and binds
    ''' rptProjects.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging2.Paging = DGPaging2.Paging.RegenPagingAndGrid)
        ' With a project type, only fields linked to it in tblPJTTypeFieldNames become columns.
        ' With "All", every field does. FieldName order sets the column order for both the header
        ' and the cells.
        Dim strSQL As String = "SELECT FN.FieldName, FN.FieldType FROM tblPJTFieldNames FN" & IIf(Len(ddlProjectType.SelectedValue) > 0, " INNER JOIN tblPJTTypeFieldNames TFN ON FN.FieldName = TFN.FieldName WHERE ProjectType = " & SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN), "") & " ORDER BY FN.FieldName"

        dtODHeader = New DataTable
        ExecSQLDR(strSQL, dtODHeader, 240, False, "")

        Dim strSQLAppend As String = String.Empty
        Dim strInnerJoinAppend As String = String.Empty
        Dim strRepeaterSQL As String = String.Empty

        If NZInt(ViewState("LID"), 0) > 0 Then
            ' Kept separately because the event and task subqueries below append it against their
            ' own RoleID column. That limits those counts to the selected salesperson's roles.
            strSQLAppend = " AND " & iContact.iContact.GenerateRolecipientString2(ViewState("LID"), "RoleID", -1, Nothing)
            strInnerJoinAppend = " INNER JOIN tblPJTProjectRoles R ON P.ProjectID = R.ProjectID AND R.Job = J.Job AND R.RoleType LIKE N'SalesP%'" & strSQLAppend
        End If

        ' Same sharing test as in LoadSideBar. Here strRepeaterSQL goes into strWhere, so projects
        ' that fail it are dropped from the grid.
        If NZInt(ViewState("LID"), 0) <> Main.GetCurrentLoginID Then
            strInnerJoinAppend = strInnerJoinAppend & " LEFT OUTER JOIN tblPJTProjectSecurity S ON P.ProjectID = S.ProjectID AND ModName = " & SQLQuotes("Sales", DBType.DBStringN) & " AND Permission = " & 4 & " AND " & Main.GenerateRecipientQueryStringForLoginID(Main.GetCurrentLoginID(), "Target") & " LEFT OUTER JOIN tblPJTProjectRoles MyRole ON P.ProjectID = MyRole.ProjectID AND MyRole.Job = J.Job AND MyRole.RoleType LIKE N'SalesP%' AND " & iContact.iContact.GetRolecipientString2("MyRole.RoleID", -1)
            strRepeaterSQL = " AND (S.ProjectID IS NOT NULL OR MyRole.ProjectID IS NOT NULL)"
        End If

        Dim oPaging As DGPaging2 = New DGPaging2(rptProjects, 10, pnlPaging, lblError)
        ' CanEdit and CanSec become the project ID when the current login has an iProject Edit or
        ' Security permission row, and '' otherwise.
        oPaging.strFields = "P.ProjectID, Title, Remarks, Client, CRoleID, EstValue, DragOnSales, EstSaleClosure, L.Description AS EstSalesConfidence, Source, LKPT.Description AS PType, LKPS.Description AS PStatus, ISNULL(PSE.ProjectID, '') AS CanEdit, ISNULL(PSS.ProjectID, '') AS CanSec"
        ' Inner joins keep only projects whose type passes the text prefix filter and whose status
        ' is the chosen one. With no chosen status, the getTypeCond funnel condition applies
        ' instead. The confidence join is outer, so projects without a confidence still show.
        oPaging.strFrom = "(tblPJTProjects P INNER JOIN tblPJTProjectJobs J ON P.ProjectID = J.ProjectID AND J.Job = ''" & " INNER JOIN tblPJTLookup LKPT ON J.Type = LKPT.LookupKey AND LKPT.LookupCat = N'ProjectType'" & IIf(Len(txtFilter.Text) > 0, " AND LKPT.Description LIKE " & SQLQuotes(txtFilter.Text & "%", DBType.DBStringN), "") & " INNER JOIN tblPJTLookup LKPS ON P.Status = LKPS.LookupKey AND LKPS.LookupCat = 'Status'" & IIf(Len(hStatus.Value) > 0, " AND P.Status = " & SQLQuotes(hStatus.Value, DBType.DBStringN), getTypeCond(ViewState("Type"), "LKPS", False)) & " LEFT OUTER JOIN tblPJTLookup L ON P.EstSaleConfidence = L.LookupKey AND L.LookupCat = 'Confidence')" & strInnerJoinAppend & " LEFT OUTER JOIN tblPJTProjectSecurity PSE ON P.ProjectID = PSE.ProjectID AND PSE.ModName = 'iProject' AND PSE.Permission = " & Permission.Edit & " AND " & Main.GenerateRecipientQueryStringForLoginID(Main.GetCurrentLoginID(), "PSE.Target") & " LEFT OUTER JOIN tblPJTProjectSecurity PSS ON P.ProjectID = PSS.ProjectID AND PSS.ModName = 'iProject' AND PSS.Permission = " & Permission.Security & " AND " & Main.GenerateRecipientQueryStringForLoginID(Main.GetCurrentLoginID(), "PSS.Target")
        ' Mid(..., 6) drops the leading " AND " (5 characters) so the conditions form a bare WHERE
        ' body. For example, " AND Type = x AND (S...)" becomes "Type = x AND (S...)". With no
        ' type and no sharing test, strWhere is empty.
        oPaging.strWhere = Mid(IIf(Len(ddlProjectType.SelectedValue) > 0, " AND Type = " & SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN), "") & strRepeaterSQL, 6)
        oPaging.strKeyField = "P.ProjectID"
        ' The role and security joins can return several rows per project. Grouping by every
        ' selected column collapses them back to one row each.
        oPaging.strGroupBy = "P.ProjectID, Title, Remarks, Client, CRoleID, EstValue, DragOnSales, EstSaleClosure, L.Description, Source, LKPT.Description, LKPS.Description, PSE.ProjectID, PSS.ProjectID"
        ' ProjectID is added as a tie-breaker in the same direction, so rows with equal sort
        ' values keep a fixed order across pages. For example, sort "Title" with direction " DESC"
        ' gives "Title DESC, P.ProjectID DESC". Sorting by ProjectID itself adds nothing.
        oPaging.strOrderBy = ddlDgSort.SelectedValue & ddlDgSortDir.SelectedValue & IIf(ddlDgSort.SelectedValue = oPaging.strKeyField, "", ", " & oPaging.strKeyField & ddlDgSortDir.SelectedValue)

        'This block in complicated situations is used to display dynamic columns whereby joins must be performed with third tables (i.e. tblPJTProjectData)
        If ddlDgSort.SelectedIndex >= ViewState("DGSortOItemCount") Then
            With oPaging
                ' The alias is numbered by the dropdown index, so index 7 joins PD7 on the field
                ' named by the item's text. The item's value must name a column of that alias. It
                ' is added to GROUP BY so the grouped query can order by it.
                .strFrom = oPaging.strFrom & " LEFT OUTER JOIN tblPJTProjectData PD" & ddlDgSort.SelectedIndex & " ON PD" & ddlDgSort.SelectedIndex & ".ProjectID = P.ProjectID AND PD" & ddlDgSort.SelectedIndex & ".Job = J.Job AND PD" & ddlDgSort.SelectedIndex & ".FieldName = " & SQLQuotes(ddlDgSort.SelectedItem.Text, DBType.DBStringN)
                .strGroupBy = .strGroupBy & ", " & ddlDgSort.SelectedValue
            End With
        End If

        ' GenGrid runs with the requested paging action. GetPagingDT then supplies the rows of the
        ' current page, which limit the follow-up queries.
        oPaging.GenGrid(PagingOpt, True, -1)
        Dim dtPaging As DataTable = oPaging.GetPagingDT

        Dim strProjectIDs As String = ""

        For Each dr As DataRow In dtPaging.Rows
            ' Builds ",id1,id2..." from the quoted IDs of the current page only.
            strProjectIDs = strProjectIDs & "," & SQLQuotes(dr("ProjectID"), DBType.DBStringN)
        Next

        If Len(strProjectIDs) > 0 Then
            ' ",x,y" becomes "(x,y)". An empty page gives "('')" so the IN clauses below stay
            ' valid SQL.
            strProjectIDs = "(" & Mid(strProjectIDs, 2) & ")"
        Else
            strProjectIDs = "('')"
        End If

        ' With no LID the role filter is empty and all roles count. The next event is taken from
        ' the earliest start date of the row's project and job, then the lowest ContactID
        ' there. OD counts open tasks (status not X or C) that are past due. AT counts all open
        ' tasks. ISNULL turns "no tasks" into 0.
        strSQL = "SELECT J.ProjectID, Event, EventStartDate, ISNULL(OD,0) AS OD, ISNULL(AT,0) AS AT FROM tblPJTProjectJobs J LEFT OUTER JOIN (SELECT DISTINCT Event, EventStartDate, ProjectID, Job FROM vwPJTEventRoles WHERE ContactID IN (SELECT MIN(ContactID) FROM vwPJTEventRoles ER WHERE EventStartDate IN (SELECT Min(EventStartDate) FROM vwPJTEventRoles WHERE ProjectID = ER.ProjectID AND Job = ER.Job" & strSQLAppend & " GROUP BY ProjectID, Job)" & strSQLAppend & " GROUP BY ProjectID, Job)) E ON E.ProjecTID = J.ProjectID AND E.Job = J.Job LEFT OUTER JOIN (SELECT COUNT(RoleID) AS OD, ProjectID, Job FROM vwPJTTaskRoles WHERE OStatus <> 'X' AND OStatus <> 'C' AND TaskDueDate < GETDATE()" & strSQLAppend & " GROUP BY ProjectID, Job) ODC ON ODC.ProjectID = J.ProjectID AND ODC.Job = J.Job LEFT OUTER JOIN (SELECT COUNT(RoleID) AS AT, ProjectID, Job FROM vwPJTTaskRoles WHERE OStatus <> 'X' AND OStatus <> 'C'" & strSQLAppend & " GROUP BY ProjectID, Job) ATC ON ATC.ProjectID = J.ProjectID AND ATC.Job = J.Job WHERE J.Job = '' AND J.ProjectID IN " & strProjectIDs

        ' One row per project's main job with its next event and OD/AT task counts, matched to
        ' grid rows by ProjectID.
        dtETItem = New DataTable
        ExecSQLDR(strSQL, dtETItem, 240, False, "")

        ' Field values appear only for fields linked to the project's own type. A selected project
        ' type narrows this further.
        strSQL = "SELECT PD.ProjectID, PD.FieldName, FieldData FROM tblPJTProjectData PD INNER JOIN tblPJTProjectJobs PJ ON PD.ProjectID = PJ.ProjectID AND PD.Job = PJ.Job INNER JOIN tblPJTTypeFieldNames TFN ON TFN.FieldName = PD.FieldName AND PJ.Type = TFN.ProjectType WHERE PJ.Job = '' AND PD.ProjectID IN " & strProjectIDs & IIf(Len(ddlProjectType.SelectedValue) > 0, " AND ProjectType = " & SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN), "") & " ORDER BY PD.ProjectID, PD.FieldName"

        dtODItem = New DataTable
        ExecSQLDR(strSQL, dtODItem, 240, False, "")

        ' Staff roles on the main job that have a login. Role types must be keys of the RTypeStaff
        ' lookup.
        strSQL = "SELECT ProjectID, DisplayName, RoleType FROM vwPJTProjectRoles INNER JOIN tblPJTLookup AS RT ON vwPJTProjectRoles.RoleTypeKey = RT.LookupKey AND RT.LookupCat = 'RTypeStaff' WHERE Job = '' AND LoginID IS NOT NULL AND ProjectID IN " & strProjectIDs

        dtSalesPersons = New DataTable
        ExecSQLDR(strSQL, dtSalesPersons, 240, False, "")

        ' Binding raises rptProjects_ItemDataBound for the header and each row, and that handler
        ' reads the four tables filled above.
        rptProjects.DataSource = dtPaging
        rptProjects.DataBind()

        ' Items counts only data rows, not the header, so an empty page shows the message.
        If rptProjects.Items.Count = 0 Then
            lblError.Text = "No projects found.<br>"
        Else
            ' To refresh the repeater in case of a parent page refresh (will help to retain header dropdown values).
            ClientScript.RegisterClientScriptBlock(Me.GetType, "dgCount", "<script>dgCount = " & rptProjects.Items.Count & ";</script>")

        End If
    End Sub

    ''' <summary>
    ''' The funnel counts depend on the project type, so both parts reload.
    ''' </summary>
    Private Sub ddlProjectType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlProjectType.SelectedIndexChanged
        LoadSideBar()
        LoadData(DGPaging2.Paging.RegenPagingAndGrid)
    End Sub

    Private Sub rptSalesFunnel_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptSalesFunnel.ItemDataBound
        ' Header and footer items of the funnel carry no data row and are left as in markup.
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim strClassName, strOnClick As String

            Dim litFunnelRow As Literal = CType(e.Item.FindControl("litFunnelRow"), Literal)

            ' The row matching hStatus is drawn as selected, and clicking it does nothing.
            If e.Item.DataItem("StatusKey") = hStatus.Value Then
                strClassName = "SelFunnelRow"
                strOnClick = "return false;"

                ' IsCancelled becomes True only when the selected row's DispOrder is 101. The "All
                ' Active" row has no DispOrder, so it gives False.
                If IsNumeric(e.Item.DataItem("DispOrder")) Then
                    ViewState("IsCancelled") = (e.Item.DataItem("DispOrder") = 101)
                Else
                    ViewState("IsCancelled") = False
                End If
            Else
                strClassName = "FunnelRow"
                ' Other rows navigate in the same window ("_self") to the listing URL with the
                ' current filters and that row's StatusKey. LID is added only when one is set.
                strOnClick = Main.JSPopupWindowCall("SalesListing(Admin).aspx?Type=" & ViewState("Type") & "&PJType=" & ScriptQuotes(Server.UrlEncode(ddlProjectType.SelectedValue)) & "&Status=" & ScriptQuotes(Server.UrlEncode(e.Item.DataItem("StatusKey"))) & "&PS=" & ddlPageSize.SelectedValue & IIf(ViewState("LID") <> "", "&LID=" & ViewState("LID"), "") & "&PJTypeF=" & ScriptQuotes(Server.UrlEncode(txtFilter.Text)), "_self", 0, 0, True, True, True, True) & "return false;"
            End If

            ' The hidden inputs hStatus<n> and hStatusCount<n> carry each row's label and count,
            ' numbered by ItemIndex.
            litFunnelRow.Text = "<a href=""#"" class=""" & strClassName & """ style=""width:100%"" onclick=""" & strOnClick & """><div id=""dvStatus" & e.Item.ItemIndex & """>" & NZStr(e.Item.DataItem("Status"), "") & " (" & NZInt(e.Item.DataItem("ProjectCount"), 0) & ")</div></a><input type=""hidden"" id=""hStatus" & e.Item.ItemIndex & """ value=""" & NZStr(e.Item.DataItem("Status"), "") & """/><input type=""hidden"" id=""hStatusCount" & e.Item.ItemIndex & """ value=""" & NZStr(e.Item.DataItem("ProjectCount"), "") & """/>"

            ' Only the first row renders the collapse arrow cell, spanning all funnel rows. For
            ' example, six statuses plus "All Active" give rowspan 7. SFCount is removed
            ' afterwards so it is not carried in ViewState.
            If e.Item.ItemIndex = 0 Then
                litFunnelRow = CType(e.Item.FindControl("litFunnelCollaspable"), Literal)
                litFunnelRow.Text = "<td valign=""Top"" rowspan=""" & ViewState("SFCount") & """><a href=""#"" onclick=""decide();return false;""><input type=""image"" id=""imgArrow"" src=""" & Session("SkinPath") & "/images/iProject/ltArrow.gif""/></a></td>"
                ViewState.Remove("SFCount")
            End If
        End If
    End Sub

    Private Sub ddlDgSort_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlDgSort.SelectedIndexChanged
        ' LoadData reads the sort dropdowns directly. The ViewState copy is not read in this
        ' class.
        ViewState("strOrderBy") = CType(sender, DropDownList).SelectedValue
        LoadData(DGPaging2.Paging.RegenPagingAndGrid)
    End Sub

    Private Sub ddlDgSortDir_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlDgSortDir.SelectedIndexChanged
        ViewState("strOrderDir") = CType(sender, DropDownList).SelectedValue
        LoadData(DGPaging2.Paging.RegenPagingAndGrid)
    End Sub

    Private Sub FirstPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        ' The paging buttons only move the grid. The funnel counts are unchanged, so LoadSideBar
        ' is skipped.
        LoadData(DGPaging2.Paging.GotoFirstPage)
    End Sub

    Private Sub PrevPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PrevPage.Click
        LoadData(DGPaging2.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NextPage.Click
        LoadData(DGPaging2.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LastPage.Click
        LoadData(DGPaging2.Paging.GotoLastPage)
    End Sub

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        ' Picking a page number regenerates only the grid and keeps the pager controls as they
        ' are.
        LoadData(DGPaging2.Paging.RegenGridOnly)
    End Sub

    Private Sub ddlPageSize_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlPageSize.SelectedIndexChanged
        ' A new page size changes how rows split into pages, so the pager is rebuilt as well.
        LoadData(DGPaging2.Paging.RegenPagingAndGrid)
    End Sub

    Private Sub rptProjects_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptProjects.ItemDataBound
        Select Case e.Item.ItemType
            Case ListItemType.Header
                ' The header binds one column per custom field from dtODHeader, matching the cells
                ' the rows build later.
                Dim rpt As Repeater = e.Item.FindControl("rptODHeader")
                rpt.DataSource = dtODHeader
                rpt.DataBind()

                'Adjust colspan by the number of extra columns in header (as no of columns in repeater can be variable)
                With CType(e.Item.FindControl("tdHeader1"), HtmlTableCell)
                    .ColSpan = .ColSpan + dtODHeader.Rows.Count
                End With

                With CType(e.Item.FindControl("tdHeader2"), HtmlTableCell)
                    ' The extra 1s widen tdHeader2 when the project type is "All" and when no
                    ' status is chosen. For example, 3 fields with both unset add 5.
                    .ColSpan = .ColSpan + dtODHeader.Rows.Count + IIf(Len(ddlProjectType.SelectedValue) = 0, 1, 0) + IIf(Len(hStatus.Value) = 0, 1, 0)
                End With

                With CType(e.Item.FindControl("lbnXLDownload"), RedirectLinkButton)
                    ' The download link carries the current filters and sort in its query string,
                    ' appended to the URL set in markup.
                    .URL = .URL & "?Type=" & ViewState("Type") & "&PJType=" & ScriptQuotes(Server.UrlEncode(ddlProjectType.SelectedValue)) & "&Status=" & ScriptQuotes(Server.UrlEncode(hStatus.Value)) & IIf(ViewState("LID") <> "", "&LID=" & ViewState("LID"), "") & "&PJTypeF=" & ScriptQuotes(Server.UrlEncode(txtFilter.Text)) & "&SortBy=" & ScriptQuotes(Server.UrlEncode(ddlDgSort.SelectedValue)) & "&SortDir=" & ScriptQuotes(Server.UrlEncode(ddlDgSortDir.SelectedValue))
                End With

                Dim ddlSalesPersons As iControls.iDropDownList = CType(e.Item.FindControl("ddlSalesPersons"), iControls.iDropDownList)
                ' Lists each login holding a SalesP% staff role on the main job of a project whose
                ' status passes the funnel-type condition.
                ddlSalesPersons.SQLString = "SELECT DISTINCT LoginID, DisplayName FROM vwPJTProjectRoles R INNER JOIN tblPJTProjects P ON P.ProjectID = R.ProjectID AND R.Job = '' AND RoleTypeKey LIKE 'SalesP%' AND LoginID IS NOT NULL INNER JOIN tblPJTLookup L ON L.LookupKey = P.Status AND L.LookupCat = 'Status' INNER JOIN tblPJTLookup AS RT ON R.RoleTypeKey = RT.LookupKey AND RT.LookupCat = 'RTypeStaff'" + getTypeCond(ViewState("Type"), "L", True) + " ORDER BY DisplayName"
                ddlSalesPersons.ConnectionString = ConnStr
                ddlSalesPersons.Populate(True, "All", "")
                ' Re-selects the current LID, or "All" when none is set.
                AssignDDLValue(ViewState("LID"), ddlSalesPersons, True, "", 0)

            Case ListItemType.Item, ListItemType.AlternatingItem
                Dim dr() As DataRow, strColDirection, strColData As String

                Dim lbnOD As RedirectLinkButton = CType(e.Item.FindControl("lbnOD"), RedirectLinkButton)
                Dim lbnAT As RedirectLinkButton = CType(e.Item.FindControl("lbnAT"), RedirectLinkButton)
                Dim lbnEvent As RedirectLinkButton = CType(e.Item.FindControl("lbnEvent"), RedirectLinkButton)
                Dim litEventDate As Literal = CType(e.Item.FindControl("litEventDate"), Literal)
                Dim litOD As Literal = CType(e.Item.FindControl("litOD"), Literal)

                ' Without a matching dtETItem row, the OD, AT and event controls keep their markup
                ' text.
                dr = dtETItem.Select("ProjectID = " & SQLQuotes(NZStr(e.Item.DataItem("ProjectID"), ""), DBType.DBString))
                If dr.Length > 0 Then
                    With dr(0)
                        lbnOD.Text = NZInt(.Item("OD"), 0)
                        lbnAT.Text = "/" & NZInt(.Item("AT"), 0)

                        If IsDate(.Item("EventStartDate")) Then
                            ' The event name is HTML-encoded. Without a start date, "(nil)" shows
                            ' and litEventDate stays empty.
                            litEventDate.Text = "<br>" & Format(.Item("EventStartDate"), "d MMM yyyy")
                            lbnEvent.Text = HttpUtility.HtmlEncode(NZStr(.Item("Event"), ""))
                        Else
                            lbnEvent.Text = "(nil)"
                        End If
                    End With
                End If

                ' Every header field gets a cell, so columns stay aligned. Missing or unparseable
                ' values become &nbsp;.
                For i As Integer = 0 To dtODHeader.Rows.Count - 1
                    With dtODHeader.Rows(i)
                        ' Looks up this project's value for the header field at position i.
                        ' Looping over the header keeps the cell order equal to the header order.
                        dr = dtODItem.Select("ProjectID = " & SQLQuotes(e.Item.DataItem("ProjectID"), DBType.DBString) & " AND FieldName = " & SQLQuotes(.Item("FieldName"), DBType.DBString))
                        If dr.Length > 0 Then
                            Select Case NZInt(.Item("FieldType"), 0)
                                Case iProject.FieldType.FTDate
                                    strColDirection = "right"

                                    If IsDate(dr(0).Item("FieldData")) Then
                                        strColData = Format(CType(dr(0).Item("FieldData"), Date), "d MMM yyyy")
                                    Else
                                        strColData = "&nbsp;"
                                    End If

                                Case iProject.FieldType.FTNumber
                                    strColDirection = "right"
                                    If IsNumeric(dr(0).Item("FieldData")) Then
                                        ' Numeric text is output as stored, without HTML encoding.
                                        strColData = dr(0).Item("FieldData")
                                    Else
                                        strColData = "&nbsp;"
                                    End If

                                Case iProject.FieldType.FTCurrency
                                    strColDirection = "right"
                                    If IsNumeric(dr(0).Item("FieldData")) Then
                                        ' NZDec with "$#,##0.00" shows 1234.5 as $1,234.50.
                                        strColData = Format(NZDec(dr(0).Item("FieldData"), 0), "$#,##0.00")
                                    Else
                                        strColData = "&nbsp;"
                                    End If

                                Case Else
                                    strColDirection = ""
                                    ' Other field types are HTML-encoded text. DBNull shows as an
                                    ' empty cell.
                                    strColData = If(IsDBNull(dr(0).Item("FieldData")), "&nbsp;", HttpUtility.HtmlEncode(CStr(dr(0).Item("FieldData"))))
                            End Select
                        Else
                            strColDirection = ""
                            strColData = "&nbsp;"
                        End If
                    End With

                    With litOD
                        ' Cells accumulate in one literal. The align attribute is written only for
                        ' the right-aligned date, number and currency types.
                        .Text = .Text & "<td" & IIf(Len(strColDirection) > 0, " align=""" & strColDirection & """", "") & ">" & strColData & "</td>"
                    End With
                Next

                Dim litSalesPersons As Literal = CType(e.Item.FindControl("litSalesPersons"), Literal)
                Dim strSPText As String = ""

                ' Builds "<br>Name (RoleType)" for each staff role with a non-empty name. Blank
                ' names are skipped.
                dr = dtSalesPersons.Select("ProjectID = " & SQLQuotes(e.Item.DataItem("ProjectID"), DBType.DBString))
                For i As Integer = 0 To dr.Length - 1
                    If Len(NZStr(dr(i).Item("DisplayName"), "")) > 0 Then
                        strSPText = strSPText & "<br>" & NZStr(dr(i).Item("DisplayName"), "") & " (" & NZStr(dr(i).Item("RoleType"), "") & ")"
                    End If
                Next

                ' Mid(..., 5) strips the leading "<br>" (4 characters). For example, "<br>Ann
                ' (Sales)" becomes "Ann (Sales)". An empty list shows &nbsp;.
                litSalesPersons.Text = IIf(Len(strSPText) > 5, Mid(strSPText, 5), "&nbsp;")
        End Select
    End Sub

    Private Sub rptProjects_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptProjects.ItemCreated
        If e.Item.ItemType = ListItemType.Header Then
            ' ItemCreated runs on postbacks too, when the header is rebuilt from view state.
            ' Wiring the handler here lets a salesperson change reach the page even when no rebind
            ' happens.
            AddHandler CType(e.Item.FindControl("ddlSalesPersons"), iControls.iDropDownList).SelectedIndexChanged, AddressOf ddlSalesPersons_SelectedIndexChanged
        End If
    End Sub

    Private Sub ddlSalesPersons_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' "All" has an empty value, which NZInt reads as 0, so it clears the salesperson filter in
        ' both loaders.
        ViewState("LID") = CType(sender, iControls.iDropDownList).SelectedValue
        LoadSideBar()
        LoadData(DGPaging2.Paging.RegenPagingAndGrid)
    End Sub

    Private Sub btnFilter_Click(sender As Object, e As EventArgs) Handles btnFilter.Click
        ' Both the funnel counts and the grid use the text filter, so both reload.
        LoadSideBar()
        LoadData(DGPaging2.Paging.RegenPagingAndGrid)
    End Sub

    Private Sub rptProjects_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles rptProjects.ItemCommand
        ' UCase makes the command name match regardless of case.
        Select Case UCase(e.CommandName)
            Case "DUPLICATE"
                ' A non-empty returned ID means the copy succeeded. The lists then reload, and
                ' PJTViewer.htm opens for the new project in a window named by its ID.
                Dim strProjectID As String = DuplicateProject(e.CommandArgument, lblError.Text)
                If Len(strProjectID) > 0 Then
                    LoadSideBar()
                    LoadData(DGPaging2.Paging.RegenPagingAndGrid)
                    ClientScript.RegisterStartupScript(Me.GetType, "ShowProject", "<script>" & Main.JSPopupWindowCall("PJTViewer.htm?PID=" & Server.UrlEncode(strProjectID), strProjectID, 800, 650, True, True, True, True) & "</script>")
                End If
            Case "DELETE"
                ' The lists reload only when DeleteProject returns a positive value.
                If DeleteProject(e.CommandArgument, lblError.Text) > 0 Then
                    LoadSideBar()
                    LoadData(DGPaging2.Paging.RegenPagingAndGrid)
                End If
        End Select
    End Sub
End Class
