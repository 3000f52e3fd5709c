' Lists projects in a paged repeater, with a sidebar that counts projects per status. On first
' load the filters come from the query string: funnel type, project type, name prefix, status and
' page size. After that they come from the page controls. Every reload runs LoadSideBar and then
' LoadData. LoadData fills the four page-level DataTables before it binds rptProjects, so that
' rptProjects_ItemDataBound can look up each row's extra field cells, event, task counts and role.
' Sidebar links reopen this page with the current filters in the query string, and ViewState
' carries Type, SFCount and IsCancelled between these steps.
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class PJTListing
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

#Region "Set Paging Data"
    ''' <summary>
    ''' Field names and types. Each row becomes one extra column, in row order, in both the header
    ''' and every project row.
    ''' </summary>
    Protected dtODHeader As DataTable
    ''' <summary>
    ''' Field values for the projects on the current page only, looked up by ProjectID and FieldName
    ''' during row binding.
    ''' </summary>
    Protected dtODItem As DataTable
    ''' <summary>
    ''' One row per project on the current page, holding its earliest event and two open-task
    ''' counts.
    ''' </summary>
    Protected dtETItem As DataTable
    ''' <summary>
    ''' The current login's role types on the projects of the current page.
    ''' </summary>
    Protected dtMyRoles As DataTable
#End Region

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Other postbacks rely on their own event handlers to reload. A postback reloads here only
    ''' when hRefresh holds a positive number, and the value is reset to 0 so the next postback does
    ''' not reload again.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Cleared on every request so that a message from an earlier postback does not linger;
        ' LoadData and the item commands may set it again.
        lblError.Text = ""
        If Not IsPostBack Then
            If Len(Request.QueryString("Type")) > 0 Then
                ' Enum.Parse accepts a member name or a number, and throws if the Type value is
                ' neither.
                ViewState("Type") = [Enum].Parse(GetType(FunnelType), Web.HttpUtility.UrlDecode(Request.QueryString("Type")))
            Else
                ViewState("Type") = FunnelType.Productions
            End If

            ' An empty SelectedValue, which the "All" entry gives, is what every query here treats
            ' as no project type filter.
            ddlProjectType.ConnectionString = modData.ConnStr
            ddlProjectType.Populate(True, "All", "")

            ' The project type must be selected before LoadSideBar and LoadData run, because both
            ' read ddlProjectType.SelectedValue.
            iProject.AssignDDLValue(Web.HttpUtility.UrlDecode(Request.QueryString("PJType")), ddlProjectType, True, "", 0)
            txtFilter.Text = Web.HttpUtility.UrlDecode(Request.QueryString("PJTypeF"))
            ' Enter in the filter box clicks the element with id 'btnFilter' and returns false, so
            ' the browser does not submit the form its own way.
            txtFilter.Attributes("onkeydown") = "if (event.keyCode == 13) {document.getElementById('btnFilter').click();return false;}"
            ' hStatus holds the sidebar status key. When it is empty, LoadData filters statuses
            ' through getTypeCond instead of on one key.
            hStatus.Value = Web.HttpUtility.UrlDecode(Request.QueryString("Status"))

            ' A missing, non-numeric or zero PS value leaves the page size dropdown unchanged.
            If modData.NZInt(Request.QueryString("PS"), 0) > 0 Then iProject.AssignDDLValue(modData.NZInt(Request.QueryString("PS"), 0), ddlPageSize, False, "", 0)

            LoadSideBar()
            LoadData(DGPaging2.Paging.RegenPagingAndGrid)
        Else
            If modData.NZInt(hRefresh.Value, 0) > 0 Then
                hRefresh.Value = 0
                LoadSideBar()
                LoadData(DGPaging2.Paging.RegenPagingAndGrid)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts distinct projects per status for the sidebar, keeping only projects whose main job
    ''' ('' Job) has a role row matching GetRolecipientString2. The RIGHT OUTER JOIN keeps every
    ''' lookup row in the Status category, so a status with no projects still shows with a count of
    ''' 0. A selected project type filters on JS.Type. The name prefix filter joins only when no
    ''' project type is selected, so the sidebar ignores txtFilter in that case.
    ''' </summary>
    Private Sub LoadSideBar()
        Dim strSQL As String = _
            "SELECT Count(DISTINCT P.ProjectID) AS ProjectCount, L.LookupKey as StatusKey, L.Description as Status, L.DispOrder " & _
            "FROM tblPJTProjects P " & _
            "INNER JOIN tblPJTProjectJobs JS ON P.ProjectID = JS.ProjectID AND JS.Job = ''" & _
                IIf(Len(ddlProjectType.SelectedValue) > 0, " AND Type = " & SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN), _
                IIf(Len(txtFilter.Text) > 0, " INNER JOIN tblPJTLookup LKPT ON JS.Type = LKPT.LookupKey AND LKPT.LookupCat = N'ProjectType' AND LKPT.Description LIKE " & SQLQuotes(txtFilter.Text & "%", DBType.DBStringN), "")) & _
            " INNER JOIN tblPJTProjectRoles R ON P.ProjectID = R.ProjectID AND R.Job = JS.Job AND " & iContact.iContact.GetRolecipientString2("RoleID", -1) & _
            " RIGHT OUTER JOIN tblPJTLookup L ON P.Status = L.LookupKey " & _
            "WHERE L.LookupCat = 'Status'" & getTypeCond(CType(ViewState("Type"), FunnelType), "L", True) & _
            " GROUP BY L.LookupKey, L.Description, L.DispOrder " & _
            "ORDER BY L.DispOrder"

        Dim dtSalesFunnel As New DataTable
        ExecSQLDR(strSQL, dtSalesFunnel, 240, False, "")

        Dim drAll As DataRow = dtSalesFunnel.NewRow
        ' Only statuses with DispOrder from 0 up to 99 count toward the total. For example, counts
        ' 4, 0 and 6 at DispOrder 1, 2 and 3 give 10, while a status at 101 is left out. When no
        ' rows match, Compute yields DBNull, which the binding shows as 0 through NZInt.
        drAll.Item("ProjectCount") = dtSalesFunnel.Compute("SUM(ProjectCount)", "DispOrder >= 0 AND DispOrder < 100")
        drAll.Item("StatusKey") = ""
        drAll.Item("Status") = "All Active"
        ' Row 0 has StatusKey "", so it matches an empty hStatus and is highlighted when no status
        ' is chosen.
        dtSalesFunnel.Rows.InsertAt(drAll, 0)
        ' The row count, including the added total row, becomes the rowspan of the arrow cell that
        ' rptSalesFunnel_ItemDataBound writes on item 0.
        ViewState("SFCount") = dtSalesFunnel.Rows.Count

        rptSalesFunnel.DataSource = dtSalesFunnel
        rptSalesFunnel.DataBind()
    End Sub
    ''' <summary>
    ''' Builds the query for the pager, then collects the ProjectIDs on the resulting page and runs
    ''' three more queries limited to those IDs. Those queries fill the tables that
    ''' rptProjects_ItemDataBound reads, so the grid is bound only after all of them are loaded.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging2.Paging = DGPaging2.Paging.RegenPagingAndGrid)
        ' With a project type selected, only the fields linked to that type become columns;
        ' otherwise every field name does.
        Dim strSQLHeader As String = _
            "SELECT FN.FieldName, FN.FieldType " & _
            "FROM tblPJTFieldNames FN" & _
                IIf(Len(ddlProjectType.SelectedValue) > 0, " INNER JOIN tblPJTTypeFieldNames TFN ON TFN.FieldName = FN.FieldName " & _
                "WHERE ProjectType = " & SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN), "") & _
            " ORDER BY FN.FieldName"
        dtODHeader = New DataTable 'well, initialized as global datatable in redeclared for emptying
        ExecSQLDR(strSQLHeader, dtODHeader, 240, False, "")

        Dim dgPaging As New DGPaging2(rptProjects, 10, pnlPaging, lblError)

        ' CanEdit and CanSec hold the ProjectID when the current login has a matching security
        ' row, and '' when the left join finds none.
        dgPaging.strFields = _
            "P.ProjectID, Title, Remarks, Client, CRoleID, LKPT.Description AS PType, LKPS.Description AS PStatus" & _
            ", ISNULL(PSE.ProjectID, '') AS CanEdit, ISNULL(PSS.ProjectID, '') AS CanSec"
        ' The status filter is the single hStatus key when one is set, and otherwise getTypeCond
        ' applied to LKPS. Unlike the sidebar, the name prefix filter applies here even when a
        ' project type is selected.
        dgPaging.strFrom = _
            "(tblPJTProjects P INNER JOIN tblPJTProjectJobs J ON P.ProjectID = J.ProjectID AND J.Job = ''" & _
            " INNER JOIN tblPJTLookup LKPT ON J.Type = LKPT.LookupKey AND LKPT.LookupCat = N'ProjectType'" & _
                IIf(Len(txtFilter.Text) > 0, " AND LKPT.Description LIKE " & SQLQuotes(txtFilter.Text & "%", DBType.DBStringN), "") & _
            " INNER JOIN tblPJTLookup LKPS ON P.Status = LKPS.LookupKey AND LKPS.LookupCat = 'Status'" & _
                IIf(Len(hStatus.Value) > 0, " AND P.Status = " & SQLQuotes(hStatus.Value, DBType.DBStringN), getTypeCond(CType(ViewState("Type"), FunnelType), "LKPS", False)) & _
            ")" & _
            " INNER JOIN tblPJTProjectRoles R ON P.ProjectID = R.ProjectID AND R.Job = J.Job AND " & iContact.iContact.GetRolecipientString2("RoleID", -1) & _
            " LEFT OUTER JOIN tblPJTProjectSecurity PSE ON P.ProjectID = PSE.ProjectID AND PSE.ModName = 'iProject' AND PSE.Permission = " & Permission.Edit & _
            " AND " & IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID(), "PSE.Target") & _
            " LEFT OUTER JOIN tblPJTProjectSecurity PSS ON P.ProjectID = PSS.ProjectID AND PSS.ModName = 'iProject' AND PSS.Permission = " & Permission.Security & _
            " AND " & IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID(), "PSS.Target")
        ' Mid from character 6 drops the leading " AND " (five characters), so " AND Type = x"
        ' becomes "Type = x". An empty string stays empty.
        dgPaging.strWhere = Mid(IIf(Len(ddlProjectType.SelectedValue) > 0, " AND Type = " & SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN), ""), 6)
        dgPaging.strKeyField = "P.ProjectID"
        ' Several role rows per project can match the R join, so every selected non-aggregate
        ' column is grouped to collapse them into one row per project.
        dgPaging.strGroupBy = "P.ProjectID, Title, Remarks, Client, CRoleID, LKPT.Description, LKPS.Description, PSE.ProjectID, PSS.ProjectID"
        ' ProjectID breaks ties in the same direction unless it is already the sort column. For
        ' example, sort value Title with direction " DESC" gives "Title DESC, P.ProjectID DESC".
        dgPaging.strOrderBy = ddlDgSort.SelectedValue & ddlDgSortDir.SelectedValue & IIf(ddlDgSort.SelectedValue = dgPaging.strKeyField, "", ", " & dgPaging.strKeyField & ddlDgSortDir.SelectedValue)
        ' Sort entries at or after the index in DGSortOItemCount are project data fields. A left
        ' join aliased PD plus the index fetches that field by the item's text. The item's value
        ' must also be grouped because it is selected without aggregation.
        If ddlDgSort.SelectedIndex >= ViewState("DGSortOItemCount") Then
            With dgPaging
                .strFrom = .strFrom & " LEFT OUTER JOIN tblPJTProjectData PD" & ddlDgSort.SelectedIndex & _
                    " ON PD" & ddlDgSort.SelectedIndex & ".ProjectID = P.ProjectID" & _
                    " AND PD" & ddlDgSort.SelectedIndex & ".Job = J.Job AND PD" & ddlDgSort.SelectedIndex & ".FieldName = " & SQLQuotes(ddlDgSort.SelectedItem.Text, DBType.DBStringN)
                .strGroupBy = .strGroupBy & ", " & ddlDgSort.SelectedValue
            End With
        End If
        ' PagingOpt decides whether the page list is rebuilt and which page is shown.
        dgPaging.GenGrid(PagingOpt, True, -1)

        'Getting paging rows for filters
        Dim dtPaging As DataTable = dgPaging.GetPagingDT
        ' Builds a quoted, comma-separated ID list. For example, IDs A and B give "(qA,qB)", where
        ' q is SQLQuotes' quoting. An empty page gives "('')", which keeps the IN clause valid.
        Dim strPJIDs As String = ""
        For Each drPaging As DataRow In dtPaging.Rows
            strPJIDs &= "," & SQLQuotes(CStr(drPaging.Item("ProjectID")), DBType.DBStringN)
        Next
        strPJIDs = IIf(Len(strPJIDs) > 0, "(" & Mid(strPJIDs, 2) & ")", "('')")
        ' For each main job, the event is the earliest one among matching roles, and among rows at
        ' that date the one with the lowest ContactID. OD counts matching task roles not in status
        ' X or C whose due date is before now. AT counts the same tasks without the date limit,
        ' and ISNULL turns a project with no tasks into 0.
        Dim strSQLETItem As String = _
            "SELECT J.ProjectID, Event, EventStartDate, ISNULL(OD,0) AS OD, ISNULL(AT,0) AS AT" & _
                " FROM tblPJTProjectJobs J LEFT OUTER JOIN (SELECT DISTINCT Event, EventStartDate, ProjectID, Job FROM vwPJTEventRoles" & _
                " WHERE ContactID IN (SELECT MIN(ContactID) FROM vwPJTEventRoles ER WHERE EventStartDate IN (SELECT Min(EventStartDate)" & _
                " FROM vwPJTEventRoles WHERE ProjectID = ER.ProjectID AND Job = ER.Job AND " & iContact.iContact.GetRolecipientString2("RoleID", -1) & " GROUP BY ProjectID, Job) AND " & iContact.iContact.GetRolecipientString2("RoleID", -1) & " GROUP BY ProjectID, Job)) E" & _
                " ON E.ProjecTID = J.ProjectID AND E.Job = J.Job" & _
                " LEFT OUTER JOIN (SELECT COUNT(RoleID) AS OD, ProjectID, Job FROM vwPJTTaskRoles WHERE OStatus <> 'X' AND OStatus <> 'C' AND TaskDueDate < GETDATE() AND " & iContact.iContact.GetRolecipientString2("RoleID", -1) & " GROUP BY ProjectID, Job) ODC" & _
                " ON ODC.ProjectID = J.ProjectID AND ODC.Job = J.Job" & _
                " LEFT OUTER JOIN (SELECT COUNT(RoleID) AS AT, ProjectID, Job FROM vwPJTTaskRoles WHERE OStatus <> 'X' AND OStatus <> 'C' AND " & iContact.iContact.GetRolecipientString2("RoleID", -1) & " GROUP BY ProjectID, Job) ATC" & _
                " ON ATC.ProjectID = J.ProjectID AND ATC.Job = J.Job" & _
                " WHERE J.Job = '' AND J.ProjectID IN " & strPJIDs

        dtETItem = New DataTable
        ExecSQLDR(strSQLETItem, dtETItem, 240, False, "")

        ' Explorative Sales 2 Start
        Dim strSQLODItem As String = _
            "SELECT PD.ProjectID, PD.FieldName, FieldData" & _
                " FROM tblPJTProjectData PD" & _
                " INNER JOIN tblPJTProjectJobs PJ ON PD.ProjectID = PJ.ProjectID AND PD.Job = PJ.Job" & _
                " INNER JOIN tblPJTTypeFieldNames TFN ON PD.FieldName = TFN.FieldName AND PJ.Type = TFN.ProjectType" & _
                " WHERE PJ.Job = '' AND PD.ProjectID IN " & strPJIDs & _
                IIf(Len(ddlProjectType.SelectedValue) > 0, " AND ProjectType = " & SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN), "") & _
            " ORDER BY PD.ProjectID, PD.FieldName"
        dtODItem = New DataTable
        ExecSQLDR(strSQLODItem, dtODItem, 240, False, "")
        ' Explorative Sales 2 End

        strSQLODItem = "SELECT ProjectID, RoleType FROM vwPJTProjectRoles WHERE Job = '' AND LoginID=" & IGWebAppSecure.Main.GetCurrentLoginID() & " AND ProjectID IN " & strPJIDs
        dtMyRoles = New DataTable
        ExecSQLDR(strSQLODItem, dtMyRoles, 240, False, "")

        rptProjects.DataSource = dtPaging
        rptProjects.DataBind()

        ' With no rows there is nothing to count, so only the message is set.
        If rptProjects.Items.Count = 0 Then
            lblError.Text = "No projects found.<br>"
        Else
            ' Exposes the row count to page script as the global dgCount. The "dgCount" key lets
            ' the block be registered once per request.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "dgCount", "<script>" & "dgCount = " & rptProjects.Items.Count & ";</script>")
        End If
    End Sub

    ''' <summary>
    ''' The sidebar counts depend on the project type, so both parts are reloaded.
    ''' </summary>
    Private Sub ddlProjectType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlProjectType.SelectedIndexChanged
        LoadSideBar()
        LoadData(DGPaging2.Paging.RegenPagingAndGrid)
    End Sub


    ''' <summary>
    ''' The row whose StatusKey equals hStatus is drawn as selected, and clicking it does nothing.
    ''' Every other row reopens this page in the same window with the current type, project type,
    ''' page size and name filter, plus that row's status.
    ''' </summary>
    Private Sub rptSalesFunnel_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptSalesFunnel.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim strClass As String, strScript As String
            Dim litFunnelRow As Web.UI.WebControls.Literal = e.Item.FindControl("litFunnelRow")

            If e.Item.DataItem("StatusKey") = hStatus.Value Then
                strClass = "SelFunnelRow"
                strScript = "return false;"
                If IsNumeric(e.Item.DataItem("DispOrder")) Then
                    ' IsCancelled is true only when the selected status has DispOrder 101, and
                    ' false when DispOrder is not numeric.
                    ViewState("IsCancelled") = (e.Item.DataItem("DispOrder") = 101)
                Else
                    ViewState("IsCancelled") = False
                End If
            Else
                strClass = "FunnelRow"
                strScript = IGWebAppSecure.Main.JSPopupWindowCall( _
                        "PJTListing.aspx?Type=" & ViewState("Type") & _
                        "&PJType=" & ScriptQuotes(Server.UrlEncode(ddlProjectType.SelectedValue)) & "&Status=" & _
                        ScriptQuotes(Server.UrlEncode(e.Item.DataItem("StatusKey"))) & "&PS=" & ddlPageSize.SelectedValue & _
                        "&PJTypeF=" & ScriptQuotes(Server.UrlEncode(txtFilter.Text)), _
                        "_self", 0, 0, True, True, True, True) & "return false;"
            End If
            ' The hidden inputs hStatusN and hStatusCountN and the div dvStatusN, numbered by item
            ' index, carry each row's status text and count for client script.
            litFunnelRow.Text = "<a href=""#"" class=""" & strClass & """ style=""width:100%"" onclick=""" & strScript & _
                """><div id=""dvStatus" & e.Item.ItemIndex & """>" & _
                modData.NZStr(e.Item.DataItem("Status"), "") & " (" & modData.NZInt(e.Item.DataItem("ProjectCount"), 0) & ")</div></a>" & _
                "<input type=""hidden"" id=""hStatus" & e.Item.ItemIndex & """ value=""" & modData.NZStr(e.Item.DataItem("Status"), "") & """/>" & _
                "<input type=""hidden"" id=""hStatusCount" & e.Item.ItemIndex & """ value=""" & modData.NZStr(e.Item.DataItem("ProjectCount"), "") & """/>"

            ' Only the first item emits the collapse arrow cell, spanning all sidebar rows.
            ' SFCount is then removed so it is not carried in ViewState.
            If e.Item.ItemIndex = 0 Then
                Dim litFunnelCollaspable As Web.UI.WebControls.Literal = e.Item.FindControl("litFunnelCollaspable")
                litFunnelCollaspable.Text = "<td valign=""Top"" rowspan=""" & ViewState("SFCount") & """>" & _
                    "<a href=""#"" onclick=""decide();return false;""><input type=""image"" id=""imgArrow"" src=""" & Session("SkinPath") & "/images/iProject/ltArrow.gif""/></a></td>"
                ViewState.Remove("SFCount")
            End If
        End If
    End Sub

    ''' <summary>
    ''' LoadData rebuilds the ORDER BY from the dropdowns themselves. The sidebar is not reloaded
    ''' because its counts do not depend on sort order.
    ''' </summary>
    Private Sub ddlDgSort_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlDgSort.SelectedIndexChanged
        ViewState("strOrderBy") = CType(sender, DropDownList).SelectedValue
        LoadData(DGPaging2.Paging.RegenPagingAndGrid)
    End Sub
    Private Sub ddlDgSortDir_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlDgSortDir.SelectedIndexChanged
        ViewState("strOrderDir") = CType(sender, DropDownList).SelectedValue
        LoadData(DGPaging2.Paging.RegenPagingAndGrid)
    End Sub

#Region "Paging Controls code"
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
    ''' Changing the page keeps the page list, so only the grid is regenerated.
    ''' </summary>
    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        LoadData(DGPaging2.Paging.RegenGridOnly)
    End Sub
    ''' <summary>
    ''' A new page size changes the page count, so paging is rebuilt as well.
    ''' </summary>
    Private Sub ddlPageSize_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlPageSize.SelectedIndexChanged
        LoadData(DGPaging2.Paging.RegenPagingAndGrid)
    End Sub
#End Region

    ''' <summary>
    ''' The header binds the extra field names and widens the header cells. Each data row gets its
    ''' event, task counts, one cell per extra field and the current login's role, all read from the
    ''' tables LoadData filled before binding.
    ''' </summary>
    Private Sub rptProjects_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptProjects.ItemDataBound
        Select Case e.Item.ItemType
            Case ListItemType.Header
                '(called once in a sitting) Loading Order Header
                With CType(e.Item.FindControl("rptODHeader"), Repeater)
                    .DataSource = dtODHeader
                    .DataBind()
                End With
                With CType(e.Item.FindControl("tdHeader1"), HtmlTableCell)
                    .ColSpan = .ColSpan + dtODHeader.Rows.Count
                End With
                With CType(e.Item.FindControl("tdHeader2"), HtmlTableCell)
                    ' tdHeader2 gains one column per extra field, one more when no project type is
                    ' selected, and another when no status is selected.
                    .ColSpan += dtODHeader.Rows.Count + IIf(Len(ddlProjectType.SelectedValue) = 0, 1, 0) + IIf(Len(hStatus.Value) = 0, 1, 0)
                End With

                Dim lbnXL As IGWebAppSecure.RedirectLinkButton = e.Item.FindControl("lbnXLDownload")
                ' The download link repeats the current filters and sort in its query string.
                lbnXL.URL &= "?Type=" & ViewState("Type") & "&PJType=" & ScriptQuotes(Server.UrlEncode(ddlProjectType.SelectedValue)) & "&Status=" & ScriptQuotes(Server.UrlEncode(hStatus.Value)) & "&PJTypeF=" & ScriptQuotes(Server.UrlEncode(txtFilter.Text)) & "&SortBy=" & ScriptQuotes(Server.UrlEncode(ddlDgSort.SelectedValue)) & "&SortDir=" & ScriptQuotes(Server.UrlEncode(ddlDgSortDir.SelectedValue))

            Case ListItemType.Item, ListItemType.AlternatingItem
                'each data rows
                Dim lbnOD As IGWebAppSecure.RedirectLinkButton = e.Item.FindControl("lbnOD")
                Dim lbnAT As IGWebAppSecure.RedirectLinkButton = e.Item.FindControl("lbnAT")
                Dim lbnEvent As IGWebAppSecure.RedirectLinkButton = e.Item.FindControl("lbnEvent")
                Dim litEventDate As Web.UI.WebControls.Literal = e.Item.FindControl("litEventDate")
                Dim litOD As Web.UI.WebControls.Literal = e.Item.FindControl("litOD")
                ' Uses the first matching dtETItem row. When none exists, the OD, AT and event
                ' controls keep their markup values.
                Dim arrDR() As DataRow = dtETItem.Select("ProjectID = " & SQLQuotes(modData.NZStr(e.Item.DataItem("ProjectID"), ""), DBType.DBString))
                If arrDR.Length > 0 Then
                    With arrDR(0)
                        lbnOD.Text = modData.NZInt(.Item("OD"), 0)
                        lbnAT.Text = "/" & modData.NZInt(.Item("AT"), 0)
                        ' Without an event date the date literal stays empty and the event link
                        ' reads "(nil)".
                        If IsDate(.Item("EventStartDate")) Then
                            litEventDate.Text = "<br>" & Format(.Item("EventStartDate"), "d MMM yyyy")
                            lbnEvent.Text = HttpUtility.HtmlEncode(modData.NZStr(.Item("Event"), ""))
                        Else
                            lbnEvent.Text = "(nil)"
                        End If
                    End With
                End If

                ' Explorative Sales 2 Start
                Dim sAlign As String, sText As String
                Dim i As Integer
                ' Cells are emitted in dtODHeader order so they line up with the header columns. A
                ' project with no value for a field gets an empty cell.
                For i = 0 To dtODHeader.Rows.Count - 1
                    With dtODHeader.Rows(i)
                        arrDR = dtODItem.Select("ProjectID = " & SQLQuotes(e.Item.DataItem("ProjectID"), DBType.DBString) & " AND FieldName = " & SQLQuotes(.Item("FieldName"), DBType.DBString))
                        If arrDR.Length > 0 Then
                            With arrDR(0)
                                ' Values that do not parse as their declared type render as
                                ' &nbsp;. For example, currency 1234.5 renders as "$1,234.50",
                                ' right-aligned. Only the string case needs HTML encoding, since
                                ' the others are formatted values.
                                Select Case modData.NZInt(dtODHeader.Rows(i).Item("FieldType"), 0)
                                    Case iProject.FieldType.FTDate 'Date
                                        sAlign = "right"
                                        If IsDate(.Item("FieldData")) Then
                                            sText = Format(CDate(.Item("FieldData")), "d MMM yyyy")
                                        Else
                                            sText = "&nbsp;"
                                        End If
                                    Case iProject.FieldType.FTNumber 'Integer
                                        sAlign = "right"
                                        If IsNumeric(.Item("FieldData")) Then
                                            sText = CStr(.Item("FieldData"))
                                        Else
                                            sText = "&nbsp;"
                                        End If
                                    Case iProject.FieldType.FTCurrency 'Decimal
                                        sAlign = "right"
                                        If IsNumeric(.Item("FieldData")) Then
                                            sText = Format(modData.NZDec(.Item("FieldData"), 0), "$#,##0.00")
                                        Else
                                            sText = "&nbsp;"
                                        End If
                                    Case Else 'String & Email
                                        sAlign = ""
                                        sText = If(IsDBNull(.Item("FieldData")), "&nbsp;", HttpUtility.HtmlEncode(CStr(.Item("FieldData"))))
                                End Select
                            End With
                        Else
                            sAlign = ""
                            sText = "&nbsp;"
                        End If
                    End With
                    With litOD
                        ' Appending builds up all of the row's cells in the one literal.
                        .Text &= "<td" & IIf(Len(sAlign) > 0, " align=""" & sAlign & """", "") & ">" & sText & "</td>"
                    End With
                Next i
                ' Explorative Sales 2 End

                Dim strMyRole As String
                With CType(e.Item.FindControl("litMyRole"), Web.UI.WebControls.Literal)
                    ' Only the first role row found for the project is shown; an empty role shows
                    ' as &nbsp;.
                    arrDR = dtMyRoles.Select("ProjectID = " & SQLQuotes(e.Item.DataItem("ProjectID"), DBType.DBString))
                    If arrDR.Length > 0 Then
                        strMyRole = modData.NZStr(arrDR(0)("RoleType"), "")
                        .Text = IIf(Len(strMyRole) > 0, strMyRole, "&nbsp;")
                    Else
                        .Text = "&nbsp;"
                    End If
                End With

        End Select

    End Sub

    ''' <summary>
    ''' The filter text affects both the sidebar counts and the grid, so both are reloaded.
    ''' </summary>
    Private Sub btnFilter_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFilter.Click
        LoadSideBar()
        LoadData(DGPaging2.Paging.RegenPagingAndGrid)
    End Sub

    ''' <summary>
    ''' Command names are compared in upper case, so their casing does not matter. Both commands
    ''' receive lblError.Text for messages and reload the sidebar and grid only on success.
    ''' </summary>
    Private Sub rptProjects_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptProjects.ItemCommand
        Dim strProjectID As String
        Select Case UCase(e.CommandName)
            Case "DUPLICATE"
                ' A non-empty returned ID marks success. The new project then opens in a popup
                ' window named by that ID.
                strProjectID = DuplicateProject(e.CommandArgument, lblError.Text)
                If Len(strProjectID) > 0 Then
                    LoadSideBar()
                    LoadData(DGPaging2.Paging.RegenPagingAndGrid)
                    ClientScript.RegisterStartupScript(Me.GetType, "ShowProject", "<script>" & _
                        IGWebAppSecure.Main.JSPopupWindowCall("PJTViewer.htm?PID=" & Server.UrlEncode(strProjectID), strProjectID, 800, 650, True, True, True, True) & "</script>")
                End If
            Case "DELETE"
                ' The grid reloads only when DeleteProject returns a positive number.
                If DeleteProject(e.CommandArgument, lblError.Text) > 0 Then
                    LoadSideBar()
                    LoadData(DGPaging2.Paging.RegenPagingAndGrid)
                End If
        End Select

    End Sub


End Class
