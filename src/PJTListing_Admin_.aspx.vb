Imports System.Web.UI.WebControls
Imports System.Web.HttpUtility
Imports System.Collections.Generic
Imports iControls
Imports iKnowledgeBase.Knowledge_Article
Imports iContact
Imports IGWebAppSecure

Partial Class PJTListing_Admin
    Inherits System.Web.UI.Page

    '-------------------------------------------------------------------------------------------------
    ' History: 
    ' During ............, ver 2
    '   - DB changes
    '   - PResent tabbed sideset
    ' Jul 29, 2013 --> Aug 2, 2013
    '   - Provide XL download
    ' Aug 16, 2013
    '   - Update sales funnel to match newer Project DB
    ' Nov 19, 2013
    '   - fix full status in filter
    ' Dec 10, 2013
    '   - implement projects to get started
    Protected dtODHeader, dtODItem, dtStaffs, dtETItem As DataTable

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        ' Required by the Web Form Designer.
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Cleared on every request so a message from an earlier postback does not linger; LoadData
        ' and the item commands may set it again later in the same request.
        lblError.Text = ""

        ' The first GET copies the query string into ViewState and the controls. On a postback the
        ' page reloads only when client script has set hRefresh above zero; otherwise the event
        ' handlers below decide what to reload.
        If Not IsPostBack Then
            If Len(Request.QueryString("Type")) > 0 Then
                ' Enum.Parse accepts either a FunnelType member name or its numeric value and
                ' throws on anything else. Keeping the result in ViewState lets later postbacks
                ' keep the funnel type without the query string.
                ViewState("Type") = [Enum].Parse(GetType(FunnelType), UrlDecode(Request.QueryString("Type")))
            Else
                ViewState("Type") = FunnelType.Productions
            End If

            ddlProjectType.ConnectionString = ConnStr
            ' The rest of the page treats an empty selected value on ddlProjectType as no type
            ' filter, so every type-dependent clause is guarded by a Len check.
            ddlProjectType.Populate(True, "All")

            AssignDDLValue(UrlDecode(Request.QueryString("PJType")), ddlProjectType)
            Dim strLID As String = UrlDecode(Request.QueryString("LID"))
            ' A non-empty LID is passed through NZInt and back to text so that only its integer
            ' form is stored. An empty LID stays empty, and NZInt(ViewState("LID")) > 0 then fails
            ' everywhere, which means no staff filter.
            If Len(strLID) > 0 Then strLID = CStr(NZInt(strLID))
            ViewState("LID") = strLID

            txtFilter.Text = UrlDecode(Request.QueryString("PJTypeF"))
            ' Pressing Enter in the filter box clicks btnFilter on the client and cancels the
            ' browser's default submit, so filtering always runs through btnFilter_Click.
            txtFilter.Attributes("onkeydown") = "if (event.keyCode == 13) {document.getElementById('btnFilter').click();return false;}"

            ' hStatus holds the selected status key. When it is empty, LoadData falls back to the
            ' funnel-type status condition instead of one exact status.
            hStatus.Value = UrlDecode(Request.QueryString("Status"))
            ' The page size from the query string is applied only when it is a positive number;
            ' otherwise the dropdown keeps its default.
            If NZInt(Request.QueryString("PS")) > 0 Then AssignDDLValue(NZInt(Request.QueryString("PS")), ddlPageSize, False)

            LoadSideBar()
            LoadData()
        Else
            If NZInt(hRefresh.Value) > 0 Then
                ' Reset to 0 so that the next postback does not reload again unless client script
                ' sets the flag once more.
                hRefresh.Value = 0
                LoadSideBar()
                LoadData()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fills the status sidebar with distinct project counts per status lookup row. Because of the
    ''' RIGHT OUTER JOIN, a status with no matching projects still appears with a count of 0, since
    ''' COUNT(DISTINCT) ignores the NULL project IDs.
    ''' </summary>
    Private Sub LoadSideBar()

        Dim drNew As DataRow
        Dim dt As DataTable
        Dim strSQL, strMyRoles As String

        Dim strJoin As String = String.Empty
        ' With a staff member chosen, only projects where that login holds a role on the main job
        ' (Job = '') are counted.
        If NZInt(ViewState("LID")) > 0 Then strJoin = " INNER JOIN tblPJTProjectRoles R ON P.ProjectID = R.ProjectID AND R.Job = J.Job AND " + GenerateRolecipientString2(ViewState("LID"), "R.RoleID")

        ' An empty LID gives NZInt 0, so this branch also runs when no staff member is chosen. The
        ' two LEFT joins plus the IS NOT NULL test keep a project when the current login has View
        ' permission on it or holds a role on it.
        If NZInt(ViewState("LID")) <> GetCurrentLoginID() Then
            strJoin &= " LEFT OUTER JOIN tblPJTProjectSecurity S ON P.ProjectID = S.ProjectID AND ModName = " + SQLQuotes("iProject", DBType.DBStringN) + " AND Permission = " & CInt(Permission.View) & " AND " + GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "Target") & _
                " LEFT OUTER JOIN tblPJTProjectRoles MyRole ON P.ProjectID = MyRole.ProjectID AND MyRole.Job = J.Job AND " + GetRolecipientString2("MyRole.RoleID")
            ' This condition is appended to the ON clause of the right outer join, not to WHERE,
            ' so a status whose projects are all filtered out still keeps its row with a zero
            ' count.
            strMyRoles = " AND (S.ProjectID IS NOT NULL OR MyRole.ProjectID IS NOT NULL)"
        Else
            strMyRoles = ""
        End If

        ' A selected project type takes precedence over the text filter: the name-prefix LIKE join
        ' is added only when no type is selected, whereas LoadData applies both. The parentheses
        ' make the project, job and role joins resolve before the right outer join to the lookup.
        strSQL = "SELECT Count(DISTINCT P.ProjectID) AS ProjectCount, L.LookupKey as StatusKey, L.Description as Status, L.DispOrder" & _
            " FROM (tblPJTProjects P INNER JOIN tblPJTProjectJobs J ON P.ProjectID = J.ProjectID AND J.Job = ''" & _
                IIf(Len(ddlProjectType.SelectedValue) > 0, " AND Type = " + SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN), _
                IIf(Len(txtFilter.Text) > 0, " INNER JOIN tblPJTLookup LKPT ON J.Type = LKPT.LookupKey AND LKPT.LookupCat = N'ProjectType' AND LKPT.Description LIKE " + SQLQuotes(txtFilter.Text & "%", DBType.DBStringN), "")) & _
            strJoin & _
            ") RIGHT OUTER JOIN tblPJTLookup L ON P.Status = L.LookupKey" & _
             strMyRoles & _
            " WHERE L.LookupCat = 'Status'" & _
             getTypeCond(ViewState("Type"), "L") & _
            " GROUP BY L.LookupKey, L.Description, L.DispOrder" & _
            " ORDER BY L.DispOrder"

        dt = New DataTable
        ExecSQLDR(strSQL, dt)

        drNew = dt.NewRow
        ' The All Active total sums only the statuses whose DispOrder is from 0 to 99. For
        ' example, statuses at DispOrder 10 (3 projects), 20 (5 projects) and 101 (2 projects)
        ' give All Active (8).
        drNew("ProjectCount") = dt.Compute("SUM(ProjectCount)", "DispOrder >= 0 AND DispOrder < 100")
        ' The empty key matches an empty hStatus, so this row is highlighted when no single status
        ' is selected. Its DispOrder is left unset, so IsNumeric fails in the binding handler and
        ' IsCancelled becomes False.
        drNew("StatusKey") = ""
        drNew("Status") = "All Active"
        dt.Rows.InsertAt(drNew, 0)

        ' The row count, including All Active, becomes the rowspan of the collapse-arrow cell
        ' emitted for the first funnel row during the DataBind below.
        ViewState("SFCount") = dt.Rows.Count

        rptSalesFunnel.DataSource = dt
        rptSalesFunnel.DataBind()
    End Sub

    ''' <summary>
    ''' Builds the paged project list through DGPaging2, then loads three lookup tables restricted
    ''' to the project IDs on the current page. All of them, together with dtODHeader, must be
    ''' filled before rptProjects.DataBind, because rptProjects_ItemDataBound reads them for every
    ''' row.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging2.Paging = DGPaging2.Paging.RegenPagingAndGrid)

        Dim dt As DataTable
        Dim dr As DataRow
        Dim strProjectIDs, strSQL As String
        Dim dgPaging As DGPaging2

        'Determine OD Headers
        strSQL = "SELECT FN.FieldName, FN.FieldType FROM tblPJTFieldNames FN" & _
            IIf(Len(ddlProjectType.SelectedValue) > 0, " INNER JOIN tblPJTTypeFieldNames TFN ON FN.FieldName = TFN.FieldName WHERE ProjectType = " + SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN), "") & _
            " ORDER BY FN.FieldName"

        ' Each row here becomes an extra data column in the grid. With a type selected, only
        ' fields linked to that type are included; otherwise every field name is included, sorted
        ' by name.
        dtODHeader = New DataTable
        ExecSQLDR(strSQL, dtODHeader)

        Dim strJoin, strMyRole, strMyRoles As String
        strJoin = String.Empty
        strMyRole = String.Empty
        strMyRoles = String.Empty
        If NZInt(ViewState("LID")) > 0 Then
            ' strMyRole is also reused, unaliased, inside the event and task subqueries below, so
            ' their counts are limited to the chosen staff member's roles.
            strMyRole = " AND " + GenerateRolecipientString2(ViewState("LID"), "RoleID")
            strJoin = " INNER JOIN tblPJTProjectRoles R ON P.ProjectID = R.ProjectID AND R.Job = J.Job" & strMyRole
        End If
        If NZInt(ViewState("LID")) <> GetCurrentLoginID() Then
            strJoin &= " LEFT OUTER JOIN tblPJTProjectSecurity S ON P.ProjectID = S.ProjectID AND ModName = " + SQLQuotes("iProject", DBType.DBStringN) + " AND Permission = " & CInt(Permission.View) & " AND " + GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "Target") & _
                " LEFT OUTER JOIN tblPJTProjectRoles MyRole ON P.ProjectID = MyRole.ProjectID AND MyRole.Job = J.Job AND " + GetRolecipientString2("MyRole.RoleID")
            strMyRoles = " AND (S.ProjectID IS NOT NULL OR MyRole.ProjectID IS NOT NULL)"
        End If

        dgPaging = New DGPaging2(rptProjects, 10, pnlPaging, lblError)

        ' CanEdit and CanSec come back as the project ID when the current login holds Edit or
        ' Security permission through the PSE or PSS join, and as '' when it does not.
        dgPaging.strFields = "P.ProjectID, Title, Remarks, Client, CRoleID, LKPT.Description AS PType, LKPS.Description AS PStatus, ISNULL(PSE.ProjectID, '') AS CanEdit, ISNULL(PSS.ProjectID, '') AS CanSec"
        dgPaging.strFrom = "(tblPJTProjects P" & _
            " INNER JOIN tblPJTProjectJobs J ON P.ProjectID = J.ProjectID AND J.Job = ''" & _
            " INNER JOIN tblPJTLookup LKPT ON J.Type = LKPT.LookupKey AND LKPT.LookupCat = N'ProjectType'" & IIf(Len(txtFilter.Text) > 0, " AND LKPT.Description LIKE " + SQLQuotes(txtFilter.Text & "%", DBType.DBStringN), "") & _
            " INNER JOIN tblPJTLookup LKPS ON P.Status = LKPS.LookupKey AND LKPS.LookupCat = 'Status'" & _
            IIf(Len(hStatus.Value) > 0, " AND P.Status = " + SQLQuotes(hStatus.Value, DBType.DBStringN), getTypeCond(ViewState("Type"), "LKPS", False)) & ")" & _
            strJoin & _
            " LEFT OUTER JOIN tblPJTProjectSecurity PSE ON P.ProjectID = PSE.ProjectID AND PSE.ModName = 'iProject' AND PSE.Permission = " & Permission.Edit & " AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "PSE.Target") & _
            " LEFT OUTER JOIN tblPJTProjectSecurity PSS ON P.ProjectID = PSS.ProjectID AND PSS.ModName = 'iProject' AND PSS.Permission = " & Permission.Security & " AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "PSS.Target")

        ' Mid(..., 6) strips the leading " AND " (five characters) from the combined conditions.
        ' For example, a clause starting " AND Type = ..." becomes "Type = ...". If both parts are
        ' empty, the result is an empty WHERE.
        dgPaging.strWhere = Mid(IIf(Len(ddlProjectType.SelectedValue) > 0, " AND Type = " + SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN), "") & strMyRoles, 6)
        dgPaging.strKeyField = "P.ProjectID"
        'Add OD Headers Sorting

        dgPaging.strGroupBy = "P.ProjectID, Title, Remarks, Client, CRoleID, LKPT.Description, LKPS.Description, PSE.ProjectID, PSS.ProjectID"
        ' The key field is appended in the same direction as a tie-breaker so that rows with equal
        ' sort values keep a fixed order across pages. It is skipped when the sort column is
        ' already the key.
        dgPaging.strOrderBy = ddlDgSort.SelectedValue & ddlDgSortDir.SelectedValue & _
            IIf(ddlDgSort.SelectedValue = dgPaging.strKeyField, "", ", " & dgPaging.strKeyField & ddlDgSortDir.SelectedValue)

        ' Sort entries from index DGSortOItemCount onward name project data fields. Each gets its
        ' own join alias suffixed with the item index, for example PD7 for index 7, and matches on
        ' the item text as FieldName.
        If ddlDgSort.SelectedIndex >= ViewState("DGSortOItemCount") Then
            dgPaging.strFrom += " LEFT OUTER JOIN tblPJTProjectData PD" & _
                ddlDgSort.SelectedIndex & " ON PD" & _
                ddlDgSort.SelectedIndex & ".ProjectID = P.ProjectID AND PD" & _
                ddlDgSort.SelectedIndex & ".Job = J.Job AND PD" & _
                ddlDgSort.SelectedIndex & ".FieldName = " & SQLQuotes(ddlDgSort.SelectedItem.Text, DBType.DBStringN)
            ' The sort expression is added to GROUP BY so that it can appear in ORDER BY of the
            ' grouped query.
            dgPaging.strGroupBy += ", " & ddlDgSort.SelectedValue
        End If

        ' GenGrid is given the paging option chosen by the caller. GetPagingDT then supplies the
        ' current page's rows, which are bound to rptProjects below.
        dgPaging.GenGrid(PagingOpt, True)

        dt = dgPaging.GetPagingDT

        ' Builds an IN list of the page's project IDs, each quoted by SQLQuotes and
        ' comma-separated. Mid(..., 2) drops the leading comma, so two rows become (q1,q2).
        strProjectIDs = ""
        For Each dr In dt.Rows
            strProjectIDs &= "," + SQLQuotes(dr("ProjectID"), DBType.DBStringN)
        Next
        If Len(strProjectIDs) > 0 Then
            strProjectIDs = "(" & Mid(strProjectIDs, 2) & ")"
        Else
            ' An empty page still yields valid SQL, and the three queries below then return no
            ' rows.
            strProjectIDs = "('')"
        End If

        'Determine OD Items
        strSQL = "SELECT J.ProjectID, Event, EventStartDate, ISNULL(OD,0) AS OD, ISNULL(AT,0) AS AT" & _
            " FROM tblPJTProjectJobs J" & _
            " LEFT OUTER JOIN (SELECT DISTINCT Event, EventStartDate, ProjectID, Job FROM vwPJTEventRoles WHERE ContactID IN (SELECT MIN(ContactID) FROM vwPJTEventRoles ER" & _
                " WHERE EventStartDate IN (SELECT Min(EventStartDate) FROM vwPJTEventRoles WHERE ProjectID = ER.ProjectID AND Job = ER.Job" & strMyRole & " GROUP BY ProjectID, Job)" & strMyRole & " GROUP BY ProjectID, Job)) E ON E.ProjecTID = J.ProjectID AND E.Job = J.Job" & _
            " LEFT OUTER JOIN (SELECT COUNT(RoleID) AS OD, ProjectID, Job" & _
            " FROM vwPJTTaskRoles WHERE OStatus <> 'X' AND OStatus <> 'C' AND TaskDueDate < GETDATE()" & strMyRole & _
            " GROUP BY ProjectID, Job) ODC ON ODC.ProjectID = J.ProjectID AND ODC.Job = J.Job" & _
            " LEFT OUTER JOIN (SELECT COUNT(RoleID) AS AT, ProjectID, Job" & _
            " FROM vwPJTTaskRoles WHERE OStatus <> 'X' AND OStatus <> 'C'" & strMyRole & _
            " GROUP BY ProjectID, Job) ATC ON ATC.ProjectID = J.ProjectID AND ATC.Job = J.Job" & _
            " WHERE J.Job = '' AND J.ProjectID IN " & strProjectIDs
        ' One row per main job on the page. Its event is taken from the earliest EventStartDate,
        ' with MIN(ContactID) choosing a single row when several share that date. OD counts open
        ' task-role rows (status neither 'X' nor 'C') that are past due, and AT counts all open
        ' task-role rows. Both become 0 through ISNULL when there are none.
        dtETItem = New DataTable
        ExecSQLDR(strSQL, dtETItem)

        strSQL = "SELECT PD.ProjectID, PD.FieldName, FieldData" & _
            " FROM tblPJTProjectData PD" & _
            " INNER JOIN tblPJTProjectJobs PJ ON PD.ProjectID = PJ.ProjectID AND PD.Job = PJ.Job" & _
            " INNER JOIN tblPJTTypeFieldNames TFN ON TFN.FieldName = PD.FieldName AND PJ.Type = TFN.ProjectType" & _
            " WHERE PJ.Job = '' AND PD.ProjectID IN " & strProjectIDs & _
            IIf(Len(ddlProjectType.SelectedValue) > 0, " AND ProjectType = " + _
            SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN), "") & _
            " ORDER BY PD.ProjectID, PD.FieldName"

        ' Holds field values only where the field is linked to the project's own type, ordered so
        ' that each project's values sit together.
        dtODItem = New DataTable
        ExecSQLDR(strSQL, dtODItem)

        strSQL = "SELECT ProjectID, DisplayName, RoleType" & _
            " FROM vwPJTProjectRoles INNER JOIN tblPJTLookup AS RT ON vwPJTProjectRoles.RoleTypeKey = RT.LookupKey AND RT.LookupCat = 'RTypeStaff' WHERE Job = '' AND LoginID IS NOT NULL" & _
            " AND ProjectID IN " & strProjectIDs
        ' Staff are the logins attached to a project's main job whose role type is in the
        ' RTypeStaff lookup. The item binding lists them per project.
        dtStaffs = New DataTable
        ExecSQLDR(strSQL, dtStaffs)

        rptProjects.DataSource = dt
        rptProjects.DataBind()

        If rptProjects.Items.Count = 0 Then
            lblError.Text = "No projects found.<br>"
        Else
            ' Exposes the number of rendered rows to client script as the dgCount variable.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "dgCount", "<script>dgCount = " & rptProjects.Items.Count & ";</script>")
        End If

    End Sub

    ''' <summary>
    ''' Both the sidebar counts and the grid filter on project type, so both are rebuilt.
    ''' </summary>
    Private Sub ddlProjectType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlProjectType.SelectedIndexChanged
        LoadSideBar()
        LoadData()
    End Sub

    ''' <summary>
    ''' Renders each funnel row as a link. The selected status is highlighted and its link does
    ''' nothing. Every other row reloads this page in the same window with that status, carrying the
    ''' funnel type, project type, page size, staff and name filter; the page then starts again
    ''' through the first-load path of Page_Load. The sort choice is not carried.
    ''' </summary>
    Private Sub rptSalesFunnel_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptSalesFunnel.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then

            With CType(e.Item.FindControl("litFunnelRow"), Literal)
                Dim strClass, strJS As String
                If e.Item.DataItem("StatusKey") = hStatus.Value Then
                    strClass = "SelFunnelRow"

                    strJS = "return false;"

                    If IsNumeric(e.Item.DataItem("DispOrder")) Then
                        ' IsCancelled is recorded only for the selected row and is true when its
                        ' DispOrder is exactly 101.
                        ViewState("IsCancelled") = e.Item.DataItem("DispOrder") = 101
                    Else
                        ViewState("IsCancelled") = False
                    End If
                Else
                    strClass = "FunnelRow"
                    strJS = JSPopupWindowCall("PJTListing(Admin).aspx?Type=" & ViewState("Type") & "&PJType=" & _
                       ScriptQuotes(Server.UrlEncode(ddlProjectType.SelectedValue)) & "&Status=" & _
                       ScriptQuotes(Server.UrlEncode(e.Item.DataItem("StatusKey"))) & "&PS=" & ddlPageSize.SelectedValue & IIf(ViewState("LID") <> "", "&LID=" & ViewState("LID"), "") & "&PJTypeF=" & ScriptQuotes(Server.UrlEncode(txtFilter.Text)), "_self", 0, 0, True, True) & "return false;"

                End If
                ' The hidden inputs and the div are numbered by item index, so client script can
                ' read each row's status label and count by position.
                .Text = "<a href=""#"" class=""" & strClass & """ style=""width:100%"" onclick=""" & _
                    strJS & """>" & _
                    "<div id=""dvStatus" & e.Item.ItemIndex & """>" & _
                    NZStr(e.Item.DataItem("Status"), "") & _
                    " (" & NZInt(e.Item.DataItem("ProjectCount"), 0) & ")" & _
                    "</div></a>" & _
                    "<input type=""hidden"" id=""hStatus" & e.Item.ItemIndex & """ value=""" & _
                    NZStr(e.Item.DataItem("Status"), "") & """/>" & _
                    "<input type=""hidden"" id=""hStatusCount" & e.Item.ItemIndex & """ value=""" & _
                    NZStr(e.Item.DataItem("ProjectCount"), "") & """/>"
            End With
            ' Only the first row emits the arrow cell, spanning all funnel rows through SFCount.
            ' The value is then removed so it is not carried in ViewState across postbacks.
            If e.Item.ItemIndex = 0 Then
                With CType(e.Item.FindControl("litFunnelCollaspable"), Literal)
                    .Text = "<td valign=""Top"" rowspan=""" & ViewState("SFCount") & _
                        """><a href=""#"" onclick=""decide();return false;""><input type=""image"" id=""imgArrow"" src=""" & Session("SkinPath") & "/images/iProject/ltArrow.gif""/></a></td>"
                    ViewState.Remove("SFCount")
                End With
            End If
        End If
    End Sub

    Private Sub ddlDgSort_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlDgSort.SelectedIndexChanged
        ' LoadData reads the dropdowns directly. The ViewState copy only records the last choice.
        ViewState("strOrderBy") = CType(sender, DropDownList).SelectedValue
        LoadData()
    End Sub

    Private Sub ddlDgSortDir_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlDgSortDir.SelectedIndexChanged
        ViewState("strOrderDir") = CType(sender, DropDownList).SelectedValue
        LoadData()
    End Sub

    Private Sub FirstPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FirstPage.Click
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

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        ' Unlike the other paging calls, this one asks DGPaging2 to rebuild the grid only, leaving
        ' the existing paging controls as they are.
        LoadData(DGPaging2.Paging.RegenGridOnly)
    End Sub

    Private Sub ddlPageSize_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlPageSize.SelectedIndexChanged
        LoadData()
    End Sub

    ''' <summary>
    ''' The header binds the data-column headers, widens the header cells, builds the download link
    ''' with the current filters and sort, and fills the staff dropdown. Each data row then fills in
    ''' its task counts, first event, one cell per data column and its staff list.
    ''' </summary>
    Private Sub rptProjects_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptProjects.ItemDataBound

        Select Case e.Item.ItemType
            Case ListItemType.Header
                Dim rptODHeader As Repeater
                rptODHeader = e.Item.FindControl("rptODHeader")
                rptODHeader.DataSource = dtODHeader
                rptODHeader.DataBind()

                Dim tdHeader As System.Web.UI.HtmlControls.HtmlTableCell
                tdHeader = e.Item.FindControl("tdHeader1")
                ' tdHeader1 widens by one column per data field. tdHeader2 widens by the same
                ' amount, plus one when no type is selected and one more when no status is
                ' selected. For example, 3 fields with no type and a chosen status add 4 to
                ' tdHeader2.
                tdHeader.ColSpan += dtODHeader.Rows.Count

                tdHeader = e.Item.FindControl("tdHeader2")
                tdHeader.ColSpan += dtODHeader.Rows.Count + _
                    IIf(Len(ddlProjectType.SelectedValue) = 0, 1, 0) + _
                    IIf(Len(hStatus.Value) = 0, 1, 0)

                Dim lbnXLDownload As RedirectLinkButton
                lbnXLDownload = e.Item.FindControl("lbnXLDownload")
                ' The download link repeats the page's current filters plus the sort column and
                ' direction as a query string appended to the template URL.
                lbnXLDownload.URL &= "?Type=" & ViewState("Type") & "&PJType=" & _
                    ScriptQuotes(Server.UrlEncode(ddlProjectType.SelectedValue)) & "&Status=" & _
                    ScriptQuotes(Server.UrlEncode(hStatus.Value)) & IIf(ViewState("LID") <> "", "&LID=" & ViewState("LID"), "") & "&PJTypeF=" & ScriptQuotes(Server.UrlEncode(txtFilter.Text)) & _
                    "&SortBy=" & ScriptQuotes(Server.UrlEncode(ddlDgSort.SelectedValue)) & "&SortDir=" & _
                    ScriptQuotes(Server.UrlEncode(ddlDgSortDir.SelectedValue))

                Dim ddlStaffs As iDropDownList
                ddlStaffs = e.Item.FindControl("ddlStaffs")
                ' The staff list draws on the main jobs of every project whose status passes the
                ' funnel-type condition. It ignores the type, name and visibility filters used for
                ' the grid.
                ddlStaffs.SQLString = "SELECT DISTINCT LoginID, DisplayName" & _
                    " FROM vwPJTProjectRoles R INNER JOIN tblPJTProjects P ON P.ProjectID = R.ProjectID AND R.Job = '' AND LoginID IS NOT NULL INNER JOIN tblPJTLookup L ON L.LookupKey = P.Status AND L.LookupCat = 'Status' INNER JOIN tblPJTLookup AS RT ON R.RoleTypeKey = RT.LookupKey AND RT.LookupCat = 'RTypeStaff'" & getTypeCond(ViewState("Type"), "L") & " ORDER BY DisplayName"
                ddlStaffs.ConnectionString = ConnStr
                ddlStaffs.Populate(True, "All")
                AssignDDLValue(ViewState("LID"), ddlStaffs)

            Case ListItemType.Item, ListItemType.AlternatingItem

                Dim lbnOD, lbnAT, lbnEvent As RedirectLinkButton
                Dim litEventDate, litOD, litStaffs As Literal
                Dim drODArray() As DataRow
                lbnOD = e.Item.FindControl("lbnOD")
                lbnAT = e.Item.FindControl("lbnAT")
                lbnEvent = e.Item.FindControl("lbnEvent")
                litEventDate = e.Item.FindControl("litEventDate")
                litOD = e.Item.FindControl("litOD")

                ' The first matching row is used. When no row matches, the count and event
                ' controls keep their template text.
                drODArray = dtETItem.Select("ProjectID = " & SQLQuotes(NZStr(e.Item.DataItem("ProjectID"), ""), DBType.DBString))
                If drODArray.Length > 0 Then
                    With drODArray(0)
                        lbnOD.Text = NZInt(.Item("OD"), 0)
                        lbnAT.Text = "/" & NZInt(.Item("AT"), 0)

                        If IsDate(.Item("EventStartDate")) Then
                            ' Shows the event start as day, abbreviated month and four-digit year
                            ' on a new line. The event name is HTML-encoded; rows with no date
                            ' show (nil) instead.
                            litEventDate.Text = "<br>" & Format(.Item("EventStartDate"), "d MMM yyyy")
                            lbnEvent.Text = HttpUtility.HtmlEncode(NZStr(.Item("Event"), ""))
                        Else
                            lbnEvent.Text = "(nil)"
                        End If
                    End With
                End If

                Dim drODHeader As DataRow
                Dim strODAlign, strODData As String
                ' Emits one cell per header row, in header order, so the cells line up with the
                ' header repeater. A project with no value for a field gets a blank cell.
                For i As Integer = 0 To dtODHeader.Rows.Count - 1
                    drODHeader = dtODHeader.Rows(i)
                    drODArray = dtODItem.Select("ProjectID = " & SQLQuotes(e.Item.DataItem("ProjectID"), DBType.DBString) & _
                                                    " AND FieldName = " + SQLQuotes(drODHeader("FieldName"), DBType.DBString))
                    If drODArray.Length > 0 Then
                        Select Case NZInt(drODHeader.Item("FieldType"), 0)
                            Case iProject.FieldType.FTDate
                                strODAlign = "right"
                                If IsDate(drODArray(0)("FieldData")) Then
                                    strODData = Format(CDate(drODArray(0)("FieldData")), "d MMM yyyy")
                                Else
                                    strODData = "&nbsp;"
                                End If
                            Case iProject.FieldType.FTNumber
                                strODAlign = "right"
                                If IsNumeric(drODArray(0)("FieldData")) Then
                                    strODData = drODArray(0)("FieldData")
                                Else
                                    strODData = "&nbsp;"
                                End If
                            Case iProject.FieldType.FTCurrency
                                strODAlign = "right"
                                If IsNumeric(drODArray(0)("FieldData")) Then
                                    ' Currency is shown with a dollar sign, thousands separators
                                    ' and two decimals. For example, 1234.5 becomes $1,234.50.
                                    strODData = Format(NZDec(drODArray(0)("FieldData")), "$#,##0.00")
                                Else
                                    strODData = "&nbsp;"
                                End If
                            Case Else
                                strODAlign = ""
                                ' Text values are HTML-encoded, while dates and numbers are
                                ' emitted as formatted.
                                strODData = If(IsDBNull(drODArray(0)("FieldData")), "&nbsp;", HttpUtility.HtmlEncode(CStr(drODArray(0)("FieldData"))))
                        End Select
                    Else
                        strODAlign = ""
                        strODData = "&nbsp;"
                    End If
                    ' The cell markup is appended to litOD's existing text, one td per field.
                    litOD.Text &= "<td" & IIf(Len(strODAlign) > 0, " align=""" & strODAlign & """", "") & ">" & strODData & "</td>"
                Next

                litStaffs = e.Item.FindControl("litStaffs")
                Dim strStaffs As String
                strStaffs = ""

                drODArray = dtStaffs.Select("ProjectID = " & SQLQuotes(e.Item.DataItem("ProjectID"), DBType.DBString))
                For i As Integer = 0 To drODArray.Length - 1
                    If Len(NZStr(drODArray(i)("DisplayName"), "")) > 0 Then
                        strStaffs &= "<br>" & NZStr(drODArray(i)("DisplayName"), "") & " (" & NZStr(drODArray(i)("RoleType"), "") & ")"
                    End If
                Next
                ' Every entry starts with "<br>" (four characters), so Mid(..., 5) drops the first
                ' one. For example, "<br>X (Y)<br>Z (W)" becomes "X (Y)<br>Z (W)"; with no named
                ' staff, a blank space is shown.
                litStaffs.Text = IIf(Len(strStaffs) > 5, Mid(strStaffs, 5), "&nbsp;")

        End Select

    End Sub

    ''' <summary>
    ''' The staff dropdown lives inside the header template, so it cannot be wired with Handles. The
    ''' handler is attached each time the header is created, including when the repeater is rebuilt
    ''' on a postback, so the change event can reach ddlStaffs_SelectedIndexChanged.
    ''' </summary>
    Private Sub rptProjects_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptProjects.ItemCreated
        If e.Item.ItemType = ListItemType.Header Then
            AddHandler CType(e.Item.FindControl("ddlStaffs"), iDropDownList).SelectedIndexChanged, AddressOf ddlStaffs_SelectedIndexChanged
        End If
    End Sub

    Private Sub ddlStaffs_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Choosing the "All" entry stores its value as LID; later code then applies a staff filter
        ' only if that value converts to a positive number.
        ViewState("LID") = CType(sender, iDropDownList).SelectedValue
        LoadSideBar()
        LoadData()
    End Sub

    Private Sub btnFilter_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFilter.Click
        LoadSideBar()
        LoadData()
    End Sub

    Private Sub rptProjects_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptProjects.ItemCommand
        Dim strCmd, strProjectID As String

        ' Command names are compared in upper case, so their casing in the markup does not matter.
        strCmd = UCase(e.CommandName)

        Select Case strCmd
            Case "DUPLICATE"
                strProjectID = DuplicateProject(e.CommandArgument, lblError.Text)

                ' Only a non-empty new ID counts as success. The lists are refreshed and the new
                ' project is opened in a viewer popup named after its ID.
                If Len(strProjectID) > 0 Then
                    LoadSideBar()
                    LoadData()
                    ClientScript.RegisterStartupScript(Me.GetType(), "ShowProject", "<script>" & JSPopupWindowCall("PJTViewer.htm?PID=" & Server.UrlEncode(strProjectID), strProjectID, 800, 650) & "</script>")
                End If
            Case "DELETE"
                ' The lists are refreshed only when DeleteProject returns a positive result.
                If DeleteProject(e.CommandArgument, lblError.Text) > 0 Then
                    LoadSideBar()
                    LoadData()
                End If
        End Select
    End Sub

End Class
