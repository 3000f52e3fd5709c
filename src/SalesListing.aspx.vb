Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports BizCubeMain
Imports iContact.iContact
Imports iCtcFinance.iCtcFinance
Imports IGWebAppSecure
Imports IGWebAppSecure.Main

Partial Public Class SalesListing
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Per-request tables that LoadData fills and rptProjects_ItemDataBound reads. dtODHeader lists
    ''' the extra field columns. dtETItem, dtODItem and dtMyRoles hold event/task, field-value and
    ''' role rows, but only for the project IDs on the current page. Each LoadData call rebuilds all
    ''' four before binding rptProjects, so the repeater's binding must never run before LoadData
    ''' has filled them.
    ''' </summary>
    Protected dtODHeader, dtODItem, dtETItem, dtMyRoles As DataTable

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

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

#Region " SideBar Funnel "

    ''' <summary>
    ''' On the first request the filters come from the query string. On a postback the page reloads
    ''' only when the hidden field hRefresh holds a positive number. Other postbacks rely on their
    ''' event handlers to call LoadSideBar and LoadData.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblError.Text = ""
        If Not IsPostBack Then
            If Len(Request.QueryString("Type")) > 0 Then
                ' The Type value must be a FunnelType member name or number, or Enum.Parse throws.
                ' Keeping it in ViewState lets later postbacks, which no longer carry the query
                ' string, reuse it. With no Type parameter the funnel defaults to Sales.
                ViewState("Type") = [Enum].Parse(GetType(FunnelType), HttpUtility.UrlDecode(Request.QueryString("Type")))
            Else
                ViewState("Type") = FunnelType.Sales
            End If
            ' The dropdown is populated before AssignDDLValue so the requested PJType value exists
            ' to be selected. An empty SelectedValue later means no project-type restriction in
            ' every query.
            ddlProjectType.ConnectionString = ConnStr
            ddlProjectType.Populate(True, "All", "")
            AssignDDLValue(HttpUtility.UrlDecode(Request.QueryString("PJType")), ddlProjectType, True, "", 0)
            txtFilter.Text = HttpUtility.UrlDecode(Request.QueryString("PJTypeF"))
            ' Pressing Enter in the filter box clicks the element with id btnFilter and returns
            ' false, so the browser does not submit the form on its own.
            txtFilter.Attributes("onkeydown") = "if (event.keyCode == 13) {document.getElementById('btnFilter').click();return false;}"
            ' hStatus holds the selected status key. Empty means no single status, and LoadData
            ' then falls back to the getTypeCond condition.
            hStatus.Value = HttpUtility.UrlDecode(Request.QueryString("Status"))
            ' The page size from PS is applied only when it is positive; otherwise the dropdown
            ' keeps its default.
            If NZInt(Request.QueryString("PS"), 0) > 0 Then AssignDDLValue(NZInt(Request.QueryString("PS"), 0), ddlPageSize, False, "", 0)
            LoadSideBar()
            LoadData()
        ElseIf NZInt(hRefresh.Value, 0) > 0 Then
            ' Resetting the flag means a later postback does not reload again unless hRefresh is
            ' set once more.
            hRefresh.Value = 0
            LoadSideBar()
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Builds the status funnel: one row per status lookup with the count of distinct projects in
    ''' that status. Only projects that pass the project-type filter and have a SalesP% role
    ''' matching GetRolecipientString2 are counted. The status lookup is right-joined last, so a
    ''' status with no matching projects still appears with a count of 0. When the dropdown has a
    ''' value it filters on Type and the text filter is ignored. Otherwise a filter such as "Ret"
    ''' joins the type lookup with LIKE N'Ret%'.
    ''' </summary>
    Private Sub LoadSideBar()
        Dim strSQL As String, sdr As DataTable, drc As DataRow
        strSQL = "SELECT Count(DISTINCT P.ProjectID) AS ProjectCount, L.LookupKey as StatusKey, L.Description as Status, L.DispOrder" &
        " FROM tblPJTProjects P" &
        " INNER JOIN tblPJTProjectJobs JS ON P.ProjectID = JS.ProjectID AND JS.Job = ''" &
                       IIf(Len(ddlProjectType.SelectedValue) > 0,
                        " AND Type = " & SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN),
                        IIf(Len(txtFilter.Text) > 0,
                        " INNER JOIN tblPJTLookup LKPT ON JS.Type = LKPT.LookupKey AND LKPT.LookupCat = N'ProjectType' AND LKPT.Description LIKE " & SQLQuotes(txtFilter.Text & "%", DBType.DBStringN),
                        "")) &
        " INNER JOIN tblPJTProjectRoles R ON P.ProjectID = R.ProjectID AND R.Job = JS.Job AND RoleType LIKE N'SalesP%' AND " & GetRolecipientString2("RoleID", -1) &
        " RIGHT OUTER JOIN tblPJTLookup L ON P.Status = L.LookupKey" &
        " WHERE L.LookupCat = 'Status'" & getTypeCond(CType(ViewState("Type"), FunnelType), "L", True) &
        " GROUP BY L.LookupKey, L.Description, L.DispOrder" &
        " ORDER BY L.DispOrder"
        ' The filled table feeds both the synthetic All Active row and the repeater.
        sdr = New DataTable : ExecSQLDR(strSQL, sdr, 240, False, "")

        'Hack to allow for showing all Open Projects by collapsing subclasses of That status
        drc = sdr.NewRow
        ' All Active totals the counts of statuses whose DispOrder is below zero; for example,
        ' rows with counts 4 and 6 at negative DispOrder give 10. If no row matches, Compute
        ' returns DBNull, and NZInt shows it as 0 when bound.
        drc("ProjectCount") = sdr.Compute("SUM(ProjectCount)", "DispOrder < 0")
        ' The empty key matches an empty hStatus, so All Active is the selected row by default.
        ' Clicking it clears the single-status filter in LoadData.
        drc("StatusKey") = ""
        drc("Status") = "All Active"
        ' Inserting at position 0 makes this the row with ItemIndex 0, which
        ' rptSalesFunnel_ItemDataBound uses to emit the collapse-arrow cell.
        sdr.Rows.InsertAt(drc, 0)
        ' SFCount must be set before DataBind, because the first item reads it for the arrow
        ' cell's rowspan and then removes it.
        ViewState("SFCount") = sdr.Rows.Count
        rptSalesFunnel.DataSource = sdr
        rptSalesFunnel.DataBind()
    End Sub

#End Region

#Region " Report Grid "

    ''' <summary>
    ''' Runs in stages. It first loads the extra field list (all fields, or only those mapped to the
    ''' selected project type). DGPaging2 then pages the filtered project list. Three follow-up
    ''' queries, restricted to the IDs on the current page, fetch events and tasks, field values and
    ''' the user's roles. The page table is bound last, so the item binding finds every table ready.
    ''' </summary>
    Private Sub LoadData(Optional PagingOpt As DGPaging2.Paging = DGPaging2.Paging.RegenPagingAndGrid)
        Dim strSQL As String
        'Retrieve ODFields
        strSQL = "SELECT FN.FieldName, FN.FieldType" &
                 " FROM tblPJTFieldNames FN" &
                         IIf(Len(ddlProjectType.SelectedValue) > 0,
                         " INNER JOIN tblPJTTypeFieldNames TFN ON TFN.FieldName = FN.FieldName WHERE ProjectType = " & SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN),
                         "") &
                 " ORDER BY FN.FieldName"
        dtODHeader = New DataTable : ExecSQLDR(strSQL, dtODHeader, 240, False, "")

        'Retrieve Focus Projects
        Dim dg As New DGPaging2(rptProjects, 10, pnlPaging, lblError)
        ' CanEdit and CanSec hold the project ID when the current login has a matching Edit or
        ' Security row in tblPJTProjectSecurity, and '' otherwise.
        dg.strFields = "P.ProjectID, Title, Remarks, Client, CRoleID, EstValue, DragOnSales, EstSaleClosure, L.Description AS EstSalesConfidence, Source, LKPT.Description AS PType, LKPS.Description AS PStatus, ISNULL(PSE.ProjectID, '') AS CanEdit, ISNULL(PSS.ProjectID, '') AS CanSec"
        ' A chosen status (hStatus) overrides the funnel-type condition from getTypeCond. The text
        ' filter applies here whether or not a type is selected, unlike in the sidebar query.
        dg.strFrom = "(tblPJTProjects P INNER JOIN tblPJTProjectJobs J ON P.ProjectID = J.ProjectID AND J.Job = '' INNER JOIN tblPJTLookup LKPT ON J.Type = LKPT.LookupKey AND LKPT.LookupCat = N'ProjectType'" & IIf(Len(txtFilter.Text) > 0, " AND LKPT.Description LIKE " & SQLQuotes(txtFilter.Text & "%", DBType.DBStringN), "") &
                " INNER JOIN tblPJTLookup LKPS ON P.Status = LKPS.LookupKey AND LKPS.LookupCat = 'Status'" & IIf(Len(hStatus.Value) > 0, " AND P.Status = " & SQLQuotes(hStatus.Value, DBType.DBStringN), getTypeCond(CType(ViewState("Type"), FunnelType), "LKPS", False)) &
                " LEFT OUTER JOIN tblPJTLookup L ON P.EstSaleConfidence = L.LookupKey AND L.LookupCat = 'Confidence')" &
                " INNER JOIN tblPJTProjectRoles R ON P.ProjectID = R.ProjectID AND R.Job = J.Job AND RoleType LIKE N'SalesP%' AND " & GetRolecipientString2("RoleID", -1) &
                " LEFT OUTER JOIN tblPJTProjectSecurity PSE ON P.ProjectID = PSE.ProjectID AND PSE.ModName = 'iProject' AND PSE.Permission = " & Permission.Edit & " AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "PSE.Target") &
                " LEFT OUTER JOIN tblPJTProjectSecurity PSS ON P.ProjectID = PSS.ProjectID AND PSS.ModName = 'iProject' AND PSS.Permission = " & Permission.Security & " AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "PSS.Target")
        ' Mid from position 6 strips the leading " AND " (five characters), leaving "Type = ...".
        ' With no type selected, Mid of an empty string gives an empty WHERE.
        dg.strWhere = Mid(IIf(Len(ddlProjectType.SelectedValue) > 0,
                        " AND Type = " & SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN),
                        ""), 6)
        dg.strKeyField = "P.ProjectID"
        ' Every non-aggregated column in strFields is grouped. A project matched by several role
        ' or security rows therefore collapses to one grid row.
        dg.strGroupBy = "P.ProjectID, Title, Remarks, Client, CRoleID, EstValue, DragOnSales, EstSaleClosure, L.Description, Source, LKPT.Description, LKPS.Description, PSE.ProjectID, PSS.ProjectID"
        ' The direction value is appended straight after the column. For example, Title with "
        ' DESC" gives "Title DESC, P.ProjectID DESC". The key is added as a tiebreaker unless it
        ' is already the sort column.
        dg.strOrderBy = ddlDgSort.SelectedValue & ddlDgSortDir.SelectedValue &
                        IIf(ddlDgSort.SelectedValue = dg.strKeyField, "", ", " & dg.strKeyField & ddlDgSortDir.SelectedValue)

        ' Sort items at or beyond ViewState("DGSortOItemCount") are treated as custom fields. Each
        ' joins its own tblPJTProjectData alias named from the index (index 7 gives PD7), matched
        ' on the item's text as FieldName. The item's value, the sort expression, must also be
        ' grouped.
        If ddlDgSort.SelectedIndex >= ViewState("DGSortOItemCount") Then
            With dg
                .strFrom &= " LEFT OUTER JOIN tblPJTProjectData PD" & ddlDgSort.SelectedIndex & " ON PD" & ddlDgSort.SelectedIndex & ".ProjectID = P.ProjectID AND PD" & ddlDgSort.SelectedIndex & ".Job = J.Job AND PD" & ddlDgSort.SelectedIndex & ".FieldName = " & SQLQuotes(ddlDgSort.SelectedItem.Text, DBType.DBStringN)
                .strGroupBy &= ", " & ddlDgSort.SelectedValue
            End With
        End If

        ' GenGrid must run before GetPagingDT, which returns the rows of the page it just
        ' produced.
        dg.GenGrid(PagingOpt, True, -1)

        'Retrieve ETFields, ODFields, MyRoles
        Dim DTPage As DataTable = dg.GetPagingDT, strPIDs As String = "", drp As DataRow
        ' Each page row adds a quoted ID. For example, two rows give "(x,y)", where x and y are
        ' the quoted IDs. An empty page gives "('')", so the IN clauses below stay valid.
        For Each drp In DTPage.Rows
            strPIDs &= "," & SQLQuotes(CStr(drp("ProjectID")), DBType.DBStringN)
        Next
        If Len(strPIDs) > 0 Then strPIDs = "(" & Mid(strPIDs, 2) & ")" Else strPIDs = "('')"

        'EventTasks = Earliest Task + Any Overdue
        strSQL = "SELECT J.ProjectID, Event, EventStartDate, ISNULL(OD,0) AS OD, ISNULL(AT,0) AS AT" &
                 " FROM tblPJTProjectJobs J" &
                 " LEFT OUTER JOIN (SELECT DISTINCT Event, EventStartDate, ProjectID, Job FROM vwPJTEventRoles" &
                                 " WHERE ContactID IN (SELECT MIN(ContactID) FROM vwPJTEventRoles ER" &
                                                     " WHERE EventStartDate IN (SELECT Min(EventStartDate) FROM vwPJTEventRoles WHERE ProjectID = ER.ProjectID AND Job = ER.Job AND " & GetRolecipientString2("RoleID", -1) & " GROUP BY ProjectID, Job)" &
                                                     " AND " & GetRolecipientString2("RoleID", -1) & " GROUP BY ProjectID, Job))" &
                                 " E ON E.ProjecTID = J.ProjectID AND E.Job = J.Job" &
                 " LEFT OUTER JOIN (SELECT COUNT(RoleID) AS OD, ProjectID, Job FROM vwPJTTaskRoles WHERE OStatus <> 'X' AND OStatus <> 'C' AND TaskDueDate < GETDATE() AND " & GetRolecipientString2("RoleID", -1) & " GROUP BY ProjectID, Job)" &
                 " ODC ON ODC.ProjectID = J.ProjectID AND ODC.Job = J.Job" &
                 " LEFT OUTER JOIN (SELECT COUNT(RoleID) AS AT, ProjectID, Job FROM vwPJTTaskRoles WHERE OStatus <> 'X' AND OStatus <> 'C' AND " & GetRolecipientString2("RoleID", -1) & " GROUP BY ProjectID, Job)" &
                 " ATC ON ATC.ProjectID = J.ProjectID AND ATC.Job = J.Job" &
                 " WHERE J.Job = '' AND J.ProjectID IN " & strPIDs
        ' For each paged project's main job ('' Job), this picks the earliest event among the
        ' user's event roles. It also counts open tasks (OStatus neither X nor C) as AT, and those
        ' already past due as OD. ISNULL turns a missing count into 0.
        dtETItem = New DataTable : ExecSQLDR(strSQL, dtETItem, 240, False, "")

        'OtherData
        strSQL = "SELECT PD.ProjectID, PD.FieldName, FieldData" &
                 " FROM tblPJTProjectData PD" &
                 " INNER JOIN tblPJTProjectJobs PJ ON PD.ProjectID = PJ.ProjectID AND PD.Job = PJ.Job" &
                 " INNER JOIN tblPJTTypeFieldNames TFN ON PD.FieldName = TFN.FieldName AND PJ.Type = TFN.ProjectType" &
                 " WHERE PJ.Job = '' AND PD.ProjectID IN " & strPIDs &
                         IIf(Len(ddlProjectType.SelectedValue) > 0,
                         " AND ProjectType = " & SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN),
                         "") &
                 " ORDER BY PD.ProjectID, PD.FieldName"
        ' Only values for fields mapped to the project's own type are returned, and with a type
        ' selected only for that type. This matches the header columns from dtODHeader.
        dtODItem = New DataTable : ExecSQLDR(strSQL, dtODItem, 240, False, "")

        'MyRoles
        strSQL = "SELECT ProjectID, RoleType" &
                 " FROM vwPJTProjectRoles WHERE Job = '' AND LoginID=" & GetCurrentLoginID() & " AND ProjectID IN " & strPIDs
        ' These are roles held by the current login on each paged project's main job; the item
        ' binding shows only the first match.
        dtMyRoles = New DataTable : ExecSQLDR(strSQL, dtMyRoles, 240, False, "")

        rptProjects.DataSource = DTPage
        rptProjects.DataBind()
        ' With zero rows a message is shown. Otherwise the client script variable dgCount receives
        ' the number of rendered rows.
        If rptProjects.Items.Count = 0 Then
            lblError.Text = "No projects found.<br>"
        Else
            ClientScript.RegisterClientScriptBlock(Me.GetType, "dgCount", "<script>dgCount = " & rptProjects.Items.Count & ";</script>")
        End If
    End Sub

    ''' <summary>
    ''' Sidebar counts depend on the project type, so both the funnel and the grid are rebuilt.
    ''' </summary>
    Private Sub ddlProjectType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlProjectType.SelectedIndexChanged
        LoadSideBar()
        LoadData()
    End Sub

    ''' <summary>
    ''' The selected status row renders as non-clickable. Every other row reloads this page in the
    ''' same window with its status key, carrying the funnel type, project type, page size and text
    ''' filter. Values go through UrlEncode and ScriptQuotes because the URL sits inside a
    ''' JavaScript call.
    ''' </summary>
    Private Sub rptSalesFunnel_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptSalesFunnel.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim lt As Literal, rowCSS As String, rowOnClk As String
            lt = CType(e.Item.FindControl("litFunnelRow"), Literal)

            ' The comparison is with the status key, not the description. The All Active row's
            ' empty key therefore matches when no status is chosen.
            If e.Item.DataItem("StatusKey") = hStatus.Value Then
                'This row is the selected status
                rowCSS = "SelFunnelRow" : rowOnClk = "return false;"
                'Cancelled?
                If IsNumeric(e.Item.DataItem("DispOrder")) Then
                    ' IsCancelled is set only while binding the selected row. A non-numeric
                    ' DispOrder counts as not cancelled.
                    ViewState("IsCancelled") = (e.Item.DataItem("DispOrder") = 101)
                Else
                    ViewState("IsCancelled") = False
                End If
            Else
                'This row is not the selected status.  So on clicking this, select this Status
                rowCSS = "FunnelRow"
                rowOnClk = IGWebAppSecure.Main.JSPopupWindowCall(
                    "SalesListing.aspx?Type=" & ViewState("Type") & "&PJType=" & ScriptQuotes(Server.UrlEncode(ddlProjectType.SelectedValue)) & "&Status=" & ScriptQuotes(Server.UrlEncode(e.Item.DataItem("StatusKey"))) & "&PS=" & ddlPageSize.SelectedValue & "&PJTypeF=" & ScriptQuotes(Server.UrlEncode(txtFilter.Text)),
                    "_self", 0, 0, True, True, True, True) & "return false;"
            End If
            ' Element ids are suffixed with ItemIndex (dvStatus0, hStatus0, hStatusCount0 and so
            ' on). This lets client script read each row's name and count by position.
            lt.Text = "<a href=""#"" class=""" & rowCSS & """ style=""width:100%"" onclick=""" & rowOnClk & """><div id=""dvStatus" & e.Item.ItemIndex & """>" & NZStr(e.Item.DataItem("Status"), "") & " (" & NZInt(e.Item.DataItem("ProjectCount"), 0) & ")</div></a>" & _
                      "<input type=""hidden"" id=""hStatus" & e.Item.ItemIndex & """ value=""" & NZStr(e.Item.DataItem("Status"), "") & """/>" & _
                      "<input type=""hidden"" id=""hStatusCount" & e.Item.ItemIndex & """ value=""" & NZStr(e.Item.DataItem("ProjectCount"), "") & """/>"
            ' Only the first row emits the arrow cell, spanning all funnel rows through SFCount.
            ' SFCount is removed afterwards, so it is valid only for a bind that directly follows
            ' LoadSideBar.
            If e.Item.ItemIndex = 0 Then
                lt = CType(e.Item.FindControl("litFunnelCollaspable"), Literal)
                lt.Text = "<td valign=""Top"" rowspan=""" & ViewState("SFCount") & """><a href=""#"" onclick=""decide();return false;""><input type=""image"" id=""imgArrow"" src=""" & Session("SkinPath") & "/images/iProject/ltArrow.gif""/></a></td>"
                ViewState.Remove("SFCount")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The chosen column is kept in ViewState, and the grid is rebuilt. LoadData reads the sort
    ''' dropdowns directly when building ORDER BY.
    ''' </summary>
    Private Sub ddlDgSort_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlDgSort.SelectedIndexChanged
        ViewState("strOrderBy") = DirectCast(sender, DropDownList).SelectedValue
        LoadData()
    End Sub

    Private Sub ddlDgSortDir_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlDgSortDir.SelectedIndexChanged
        ViewState("strOrderDir") = DirectCast(sender, DropDownList).SelectedValue
        LoadData()
    End Sub

    ''' <summary>
    ''' Each navigation button asks DGPaging2 to move to the given page of the same query, which
    ''' LoadData rebuilds in full.
    ''' </summary>
    Private Sub FirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        LoadData(DGPaging2.Paging.GotoFirstPage)
    End Sub

    Private Sub PrevPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrevPage.Click
        LoadData(DGPaging2.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextPage.Click
        LoadData(DGPaging2.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LastPage.Click
        LoadData(DGPaging2.Paging.GotoLastPage)
    End Sub

    ''' <summary>
    ''' A page picked from cmbPage regenerates only the grid and leaves the paging controls as they
    ''' are. A page-size change rebuilds both.
    ''' </summary>
    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        LoadData(DGPaging2.Paging.RegenGridOnly)
    End Sub

    Private Sub ddlPageSize_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlPageSize.SelectedIndexChanged
        LoadData(DGPaging2.Paging.RegenPagingAndGrid)
    End Sub

    ''' <summary>
    ''' The header binds the extra field names and widens the header cells to cover them. Each item
    ''' then looks up its own rows in dtETItem, dtODItem and dtMyRoles by ProjectID.
    ''' </summary>
    Private Sub rptProjects_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptProjects.ItemDataBound
        Select Case e.Item.ItemType
            Case ListItemType.Header
                Dim rptOD As Repeater, lb As RedirectLinkButton
                rptOD = CType(e.Item.FindControl("rptODHeader"), Repeater)
                rptOD.DataSource = dtODHeader : rptOD.DataBind()
                Dim td As HtmlTableCell = CType(e.Item.FindControl("tdHeader1"), HtmlTableCell)
                td.ColSpan = td.ColSpan + dtODHeader.Rows.Count
                td = CType(e.Item.FindControl("tdHeader2"), HtmlTableCell)
                ' The second header cell grows by the field count plus one for each unset filter.
                ' For example, 3 fields, no type and a chosen status add 4.
                td.ColSpan += dtODHeader.Rows.Count + IIf(Len(ddlProjectType.SelectedValue) = 0, 1, 0) + IIf(Len(hStatus.Value) = 0, 1, 0)

                lb = CType(e.Item.FindControl("lbnXLDownload"), RedirectLinkButton)
                ' The download link's query string carries the same funnel type, filters and sort
                ' as the grid.
                lb.URL &= "?Type=" & ViewState("Type") & "&PJType=" & ScriptQuotes(Server.UrlEncode(ddlProjectType.SelectedValue)) & "&Status=" & ScriptQuotes(Server.UrlEncode(hStatus.Value)) & "&PJTypeF=" & ScriptQuotes(Server.UrlEncode(txtFilter.Text)) & "&SortBy=" & ScriptQuotes(Server.UrlEncode(ddlDgSort.SelectedValue)) & "&SortDir=" & ScriptQuotes(Server.UrlEncode(ddlDgSortDir.SelectedValue))
            Case ListItemType.Item, ListItemType.AlternatingItem
                Dim lbnOD As RedirectLinkButton, lbnAT As RedirectLinkButton, lbnEvent As RedirectLinkButton
                Dim litEventDate As Literal, litOD As Literal, drDT() As DataRow
                lbnOD = CType(e.Item.FindControl("lbnOD"), RedirectLinkButton)
                lbnAT = CType(e.Item.FindControl("lbnAT"), RedirectLinkButton)
                lbnEvent = CType(e.Item.FindControl("lbnEvent"), RedirectLinkButton)
                litEventDate = CType(e.Item.FindControl("litEventDate"), Literal)
                litOD = CType(e.Item.FindControl("litOD"), Literal)
                ' Only the first matching row is used. With none, the task counts and event
                ' controls keep their markup defaults.
                drDT = dtETItem.Select("ProjectID = " & SQLQuotes(NZStr(e.Item.DataItem("ProjectID"), ""), DBType.DBString))
                If drDT.Length > 0 Then
                    With drDT(0)
                        lbnOD.Text = NZInt(.Item("OD"), 0)
                        lbnAT.Text = "/" & NZInt(.Item("AT"), 0)
                        ' The task counts are always set. The event name and date appear only when
                        ' EventStartDate is a valid date; otherwise the event shows "(nil)".
                        If IsDate(.Item("EventStartDate")) Then
                            litEventDate.Text = "<br>" & Format(.Item("EventStartDate"), "d MMM yyyy")
                            lbnEvent.Text = HttpUtility.HtmlEncode(NZStr(.Item("Event"), ""))
                        Else
                            lbnEvent.Text = "(nil)"
                        End If
                    End With
                End If
                Dim i As Integer
                ' One cell is written per header field, in header order, so cells line up with the
                ' header columns even when a project has no value. Currency such as 1234.5 renders
                ' as "$1,234.50". Invalid dates or numbers render as a blank cell.
                For i = 0 To dtODHeader.Rows.Count - 1
                    Dim dr As DataRow = dtODHeader.Rows(i), strAlign As String, strData As String
                    drDT = dtODItem.Select("ProjectID = " & SQLQuotes(e.Item.DataItem("ProjectID"), DBType.DBString) & " AND FieldName = " & SQLQuotes(dr("FieldName"), DBType.DBString))
                    If drDT.Length > 0 Then
                        Select Case NZInt(dr("FieldType"), 0)
                            Case iProject.FieldType.FTDate 'Date
                                strAlign = "right" : strData = If(IsDate(drDT(0)("FieldData")), Format(CDate(drDT(0)("FieldData")), "d MMM yyyy"), "&nbsp;")
                            Case iProject.FieldType.FTNumber 'Number
                                strAlign = "right" : strData = If(IsNumeric(drDT(0)("FieldData")), drDT(0)("FieldData"), "&nbsp;")
                            Case iProject.FieldType.FTCurrency 'Currency
                                strAlign = "right" : strData = If(IsNumeric(drDT(0)("FieldData")), Format(NZDec(drDT(0)("FieldData"), 0), "$#,##0.00"), "&nbsp;")
                            Case Else '0/Text
                                strAlign = "" : strData = If(IsDBNull(drDT(0)("FieldData")), "&nbsp;", HttpUtility.HtmlEncode(CStr(drDT(0)("FieldData"))))
                        End Select
                    Else
                        strAlign = "" : strData = "&nbsp;"
                    End If
                    ' Cells accumulate in the literal, so it holds this row's whole set of extra
                    ' columns.
                    litOD.Text &= "<td" & IIf(Len(strAlign) > 0, " align=""" & strAlign & """", "") & ">" & strData & "</td>"
                Next
                Dim litMyRole As Literal = CType(e.Item.FindControl("litMyRole"), Literal)
                ' When there is no role row, or the role is empty, the cell gets a non-breaking
                ' space.
                drDT = dtMyRoles.Select("ProjectID = " & SQLQuotes(e.Item.DataItem("ProjectID"), DBType.DBString))
                If drDT.Length > 0 Then
                    Dim strRole As String = NZStr(drDT(0)("RoleType"), "")
                    litMyRole.Text = IIf(Len(strRole) > 0, strRole, "&nbsp;")
                Else
                    litMyRole.Text = "&nbsp;"
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The text filter also narrows the sidebar counts, so both the funnel and the grid reload.
    ''' </summary>
    Private Sub btnFilter_Click(sender As Object, e As EventArgs) Handles btnFilter.Click
        LoadSideBar()
        LoadData()
    End Sub

    Private Sub rptProjects_ItemCommand(ByVal source As Object,
                                        ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptProjects.ItemCommand
        ' Command names are upper-cased, so the markup's casing does not matter.
        Dim strCommand As String = UCase(e.CommandName), intResult As Integer, strResult As String
        If strCommand = "DUPLICATE" Then
            ' A non-empty result is taken as the new project's ID. After reloading, the page opens
            ' PJTViewer.htm for that ID in an 800 by 650 popup.
            strResult = DuplicateProject(e.CommandArgument, lblError.Text)
            If Len(strResult) > 0 Then
                LoadSideBar()
                LoadData()
                ClientScript.RegisterStartupScript(Me.GetType, "ShowProject", "<script>" & IGWebAppSecure.Main.JSPopupWindowCall("PJTViewer.htm?PID=" & Server.UrlEncode(strResult), strResult, 800, 650, True, True, True, True) & "</script>")
            End If
        ElseIf strCommand = "DELETE" Then
            ' The lists are reloaded only when DeleteProject returns a positive number.
            intResult = DeleteProject(e.CommandArgument, lblError.Text)
            If intResult > 0 Then
                LoadSideBar()
                LoadData()
            End If
        End If
    End Sub

#End Region

End Class
