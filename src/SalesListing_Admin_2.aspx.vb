' Shows sales and project records as a tree of project stages, each with a count, and a paged,
' editable spreadsheet grid filtered by stage, type, search text and the selected view type.
' Page_Load enables view types from admin and team permissions, then fills the dropdowns, loads
' the tree and builds the grid. Each later filter change, tree click or paging control rebuilds
' through LoadTree and InitPaging. InitPaging keeps the full unpaged query in Session, under a key
' held in ViewState, for the CSV export. Cell edits call one stored procedure per changed cell,
' and PreRender rebuilds only when every edit saved.
Imports System.Data
Imports System.Data.SqlClient
Imports iKnowledge.iKnowledge
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports FarPoint.Web.Spread
Imports System.Web.UI.HtmlControls
Imports Telerik.Web.UI
Imports ClosedXML.Excel
Imports BizCubeMain.modMainTblCol
Imports BizCubeMain.modMainSpread
Imports iControls.iDropDownList
Imports IGWebAppSecure.Main
Partial Public Class SalesListing_Admin_2
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Reset to False on every load, set only by fpsProjects_UpdateCommand and read in PreRender,
    ''' so the rebuild after an edit runs once all event handlers are done.
    ''' </summary>
    Friend RefreshGridNTree As Boolean

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        RefreshGridNTree = False
        lblError.Text = ""
        ' Setup runs on the first request, or on any postback where the hidden hRefresh field
        ' holds a value; the field is cleared at the end so later postbacks skip it.
        If Len(hRefresh.Value) > 0 Or Not Page.IsPostBack Then
            ' The item is removed from the list, not just disabled, so the admin branch below,
            ' which enables every remaining item, cannot bring it back.
            If CheckTeamPermission = PermissionLevel.NoTeams Then rblViewType.Items.Remove(rblViewType.Items.FindByValue(ListingType.ProjectTeam)) 'No team support and no admin user setup, then remove list item 'Team'
            ' Admins get every remaining view type and start on the Admin view; other users get at
            ' most one enabled item, depending on the team setup.
            If IsProjectAdmin(GetCurrentLoginID) = True Then
                rblViewType.SelectedValue = ListingType.Admin
                'Enable all listing types
                For Each Item As ListItem In rblViewType.Items
                    Item.Enabled = True
                Next
            Else
                If CheckTeamPermission = PermissionLevel.TeamNoAdmin Then 'Team support but no admin defined, then allow users who have DefPJT template show rights only
                    ' Without view rights on this template nothing is enabled or selected here, so
                    ' the list keeps its state from the markup.
                    If HaveTemplatePermission("Tmpl:DefaultPJT", Permission.View) = True Then 'allow only users that have template permission. 
                        rblViewType.Items.FindByValue(ListingType.ProjectTeam).Enabled = True
                        rblViewType.SelectedValue = ListingType.ProjectTeam
                    End If
                Else
                    rblViewType.Items.FindByValue(ListingType.MyProjects).Enabled = True
                    rblViewType.SelectedValue = ListingType.MyProjects
                End If
            End If
            'BIND DROPDOWNLISTS
            Try
                ' Dropdowns must be filled before "Sales" can be selected, and the tree is loaded
                ' after that so LoadTree can select the matching node before InitPaging reads
                ' ddlPjtStatus for its filter.
                PopulatePage()
                ddlPjtStatus.SelectedValue = "Sales"
                LoadTree(rblViewType.SelectedValue)
                InitPaging(SecLevel:=rblViewType.SelectedValue, AddNewSheet:=True)
            Catch ex As Exception
                ' A failure in any step is only logged; hRefresh is still cleared below.
                FileLog2("SalesListing(Admin)2->Page_Load->ex.Message:" & ex.Message, 0)
            End Try
            hRefresh.Value = ""
        End If
    End Sub
    Protected Sub PopulatePage()
        With ddlPjtType
            .ConnectionString = ConnStr
            .Populate(False, "", "")
        End With

        With ddlPjtStatus
            .ConnectionString = ConnStr
            .Populate(False, "", "")
        End With

        With ddlDgSort
            .ConnectionString = ConnStr
            .Populate(False, "", "")
        End With
    End Sub
    '--- End of Dropdownlist Initialization Section -----------------
    '--- Paging Section ---------------------------------------------
    Protected Sub LoadTree(ByVal SecLevel As Integer)
        ' Each node's text gets its project count appended, e.g. a stage "Sales" with 12 matching
        ' projects shows "Sales (12)". The count function is given the view level and a role ID,
        ' which is the current role only for MyProjects and 0 for every other level.
        Dim strSQL As String = String.Empty
        Dim intRoleID As Integer = 0
        Dim dt As DataTable = Nothing
        intRoleID = 0

        Try
            If SecLevel = ListingType.MyProjects Then
                intRoleID = iContact.iContact.GetCurrentRoleID()
            End If
            strSQL = "SELECT A.ParentID, A.ItemID, A.ItemKey, A.Description + ' (' + CAST(A.PJTCount AS NVARCHAR) + ')' AS Description, A.DispOrder " &
                    "FROM(SELECT ParentID, ItemID, ItemKey, Description, DispOrder, dbo.fnPJT_GetPJTStatusCount(ItemKey, " & SecLevel & ", " & intRoleID & ") AS PJTCount " &
                    "FROM tblPJTProjectStages) AS A"

            ' When the query returns no rows the tree is rebound empty, so no previous nodes stay.
            If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
                rtvSnP.DataValueField = "ItemKey"
                rtvSnP.DataTextField = "Description"
                rtvSnP.DataFieldParentID = "ParentID"
                rtvSnP.DataFieldID = "ItemID"
                rtvSnP.DataSource = dt
                rtvSnP.DataBind()
                'If the value of ddlPjtStatus is a node of rtvSnP, select that node
                Dim selectNode As RadTreeNode = rtvSnP.FindNodeByValue(ddlPjtStatus.SelectedValue)
                If Not selectNode Is Nothing Then
                    selectNode.Selected = True
                    ' Writes the node value back so the dropdown and tree agree; when no node
                    ' matches, the dropdown keeps its value and no node is selected.
                    ddlPjtStatus.SelectedValue = rtvSnP.SelectedNode.Value
                End If
                ' Expanding every node keeps child stages visible after each rebind.
                rtvSnP.ExpandAllNodes()
            Else
                rtvSnP.DataSource = dt
                rtvSnP.DataBind()
            End If
        Catch ex As Exception
            FileLog2("SalesListing(Admin)2> LoadTree> ex.Message> " & ex.Message, 0)
        End Try
    End Sub

    Private Sub InitPaging(ByVal SecLevel As Integer, _
                           ByVal AddNewSheet As Boolean, _
                           Optional ByVal PagingFunc As DGPaging2.Paging = DGPaging2.Paging.RegenPagingAndGrid, _
                           Optional RefreshDG As Boolean = True)
        ' Builds the WHERE clause from the status, view level, type and search text, joining each
        ' part with AND only when an earlier part exists. For example, a non-parent status, a type
        ' and search text give the Sts condition AND the [Type] condition AND the bracketed
        ' ProjectID/Client/Title test. The grid is then generated and the export query stored.
        Dim Msg As String = vbNullString, strCols As String = vbNullString, strWhere As String = vbNullString
        Dim dtDG As DataTable = Nothing, dtTblCols As DataTable = Nothing
        Dim objDG2 As DGPaging2
        Dim alDBCols As New ArrayList, alUpdateSPs As New ArrayList
        Dim intUserID As Integer = 0, intRoleID As Integer = 0
        Dim strErr As String = String.Empty
        Try
            intUserID = iContact.iContact.GetCurrentUserID()
            intRoleID = iContact.iContact.GetCurrentRoleID()

            ' "All" in any letter case adds no status condition.
            If UCase(ddlPjtStatus.SelectedValue) <> "ALL" Then
                If IsParentNode(ddlPjtStatus.SelectedValue) = True Then
                    ' A top-level stage filters on itself and all of its child stages.
                    strWhere = " Sts IN (SELECT ItemKey FROM tblPJTProjectStages WHERE ItemKey = " & SQLQuotes(ddlPjtStatus.SelectedValue, DBType.DBStringN) & " OR ParentID = (SELECT ItemID FROM tblPJTProjectStages WHERE ItemKey = " & SQLQuotes(ddlPjtStatus.SelectedValue, DBType.DBStringN) & "))"
                Else
                    strWhere = " Sts = " & SQLQuotes(ddlPjtStatus.SelectedValue, DBType.DBStringN)
                End If
            End If

            Select Case SecLevel
                Case ListingType.MyProjects
                    ' Only MyProjects narrows rows by role here; other view levels add nothing in
                    ' this block.
                    strWhere &= IIf(Len(strWhere) > 0, " AND ", "") & "dbo.fnPJT_IsMyProject(ProjectID, " & intRoleID & ", '') = 1"
            End Select
            ' An empty type or "All" adds no type condition.
            If ddlPjtType.SelectedValue <> "" AndAlso UCase(ddlPjtType.SelectedValue) <> "ALL" Then
                strWhere &= IIf(Len(strWhere) > 0, " AND ", "") & "[Type] = " & SQLQuotes(ddlPjtType.SelectedValue, DBType.DBStringN)
            End If
            If Len(txtPjtDetails.Text) > 0 Then
                ' The search text must equal ProjectID exactly, or appear anywhere in Client or
                ' Title.
                strWhere &= IIf(Len(strWhere) > 0, " AND ", "") & "([ProjectID]=" & SQLQuotes(txtPjtDetails.Text, DBType.DBStringN) & " OR " & _
                    "[Client] LIKE " & SQLQuotes("%" & txtPjtDetails.Text & "%", DBType.DBStringN) & " OR " & _
                    "[Title] LIKE " & SQLQuotes("%" & txtPjtDetails.Text & "%", DBType.DBStringN) & ")"
            End If

            'GET COLUMNS
            GetModuleTableColsAndNames(dtTblCols, "PJT", "Listing", strCols, False, Msg)

            ' With no columns configured, the grid is emptied, paging hidden and the stored export
            ' query cleared.
            If Len(strCols) > 0 Then
                'GENERATE GRID ACCORDING TO PAGING USED
                objDG2 = New DGPaging2(pnlPaging, lblNoRecords)

                'OBJ INIT
                objDG2.strFields = strCols
                objDG2.strFrom = "vwPJTSales_Projects"
                objDG2.strKeyField = "ProjectID"
                objDG2.strWhere = IIf(Len(strWhere) > 0, strWhere, "")
                ' The sort direction value is appended right after the column, then ProjectID with
                ' the same direction is added as a tiebreaker unless the sort column is ProjectID.
                ' With sort "Client" and direction " DESC" this gives "Client DESC, ProjectID
                ' DESC"; an empty sort column gives an empty order.
                objDG2.strOrderBy = ddlDgSort.SelectedValue & _
                        IIf(Len(ddlDgSort.SelectedValue) > 0, ddlDgSortDir.SelectedValue, "") & _
                        IIf(Len(ddlDgSort.SelectedValue) > 0, IIf(ddlDgSort.SelectedValue = objDG2.strKeyField, "", ", " & objDG2.strKeyField & ddlDgSortDir.SelectedValue), "")

                ' The caller's PagingFunc decides whether paging is rebuilt or moved; the page's
                ' rows are read only after this call.
                objDG2.GenGrid(PagingFunc, False, -1)
                dtDG = objDG2.GetPagingDT()
                ' The key is created once per page instance and kept in ViewState, so each open
                ' copy of the page has its own export query; the Session value is replaced on each
                ' rebuild so export follows the latest filters.
                Dim strAllDataKey As String = NZStr(ViewState("AllDataSQLKey"), "")
                If Len(strAllDataKey) = 0 Then
                    strAllDataKey = "SalesListing_Admin_2.AllDataSQL." & Guid.NewGuid().ToString("N")
                    ViewState("AllDataSQLKey") = strAllDataKey
                End If
                Session(strAllDataKey) = objDG2.GetAllDataSQL()
                ' One entry per configured column, in table order. The update handler looks these
                ' lists up by the edited column's position, so they must line up with the grid
                ' columns built from the same table.
                For Each dr As DataRow In dtTblCols.Rows
                    alDBCols.Add(NZStr(dr("DBColName"), ""))
                    alUpdateSPs.Add(NZStr(dr("OtherData1"), ""))
                Next
                ViewState.Add("DBCols", alDBCols)
                ViewState.Add("UpdateSPs", alUpdateSPs)
                PopulateSpread(fpsProjects, dtTblCols, dtDG, Nothing, Nothing, Nothing, "Arial", 11, 8, AddNewSheet)
                fpsProjects.ActiveSheetView.DefaultRowHeight = 20
                fpsProjects.CommandBar.ButtonType = CType(1, FarPoint.Web.Spread.ButtonType)
                fpsProjects.CommandBar.Font.Name = "Arial"
            Else
                fpsProjects.Sheets.Count = 0
                pnlPaging.Visible = False
                Session.Remove(NZStr(ViewState("AllDataSQLKey"), ""))
            End If

            If Len(Msg) > 0 Then
                ' Backslashes are escaped before quotes so the added escape characters are not
                ' doubled, e.g. it's becomes it\'s, which can sit inside the single-quoted script
                ' string.
                Dim sMsg As String = Replace(Replace(Msg, "\", "\\"), "'", "\'")
                Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "Err", "ajaxError('" & sMsg & "');", True)
            End If
        Catch ex As Exception
            ' Any failure is only logged, so the grid may keep its previous contents.
            FileLog2("SalesListing(Admin)2> InitPaging> ex.Message> " & ex.Message, 0)
        End Try
    End Sub

    Private Sub FirstPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        ' Each paging control rebuilds through InitPaging with a different PagingFunc; the page
        ' picker regenerates only the grid, while a page size change regenerates paging too.
        InitPaging(SecLevel:=rblViewType.SelectedValue, AddNewSheet:=True, PagingFunc:=DGPaging2.Paging.GotoFirstPage)
    End Sub

    Private Sub PrevPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PrevPage.Click
        InitPaging(SecLevel:=rblViewType.SelectedValue, AddNewSheet:=True, PagingFunc:=DGPaging2.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NextPage.Click
        InitPaging(SecLevel:=rblViewType.SelectedValue, AddNewSheet:=True, PagingFunc:=DGPaging2.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LastPage.Click
        InitPaging(SecLevel:=rblViewType.SelectedValue, AddNewSheet:=True, PagingFunc:=DGPaging2.Paging.GotoLastPage)
    End Sub

    Private Sub cmbPage_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPage.SelectedIndexChanged
        InitPaging(SecLevel:=rblViewType.SelectedValue, AddNewSheet:=True, PagingFunc:=DGPaging2.Paging.RegenGridOnly)
    End Sub

    Private Sub ddlPageSize_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlPageSize.SelectedIndexChanged
        InitPaging(SecLevel:=rblViewType.SelectedValue, AddNewSheet:=True, PagingFunc:=DGPaging2.Paging.RegenPagingAndGrid)
    End Sub

    '--- Page Initialization Section --------------------------------
    '--- Button and Combo/ListBox Event Handles Section -------------
    Private Sub rtvSnP_NodeClick(ByVal sender As Object, ByVal e As Telerik.Web.UI.RadTreeNodeEventArgs) Handles rtvSnP.NodeClick
        ' The clicked node drives the status filter. The tree is not reloaded here, so its counts
        ' stay as last loaded.
        ddlPjtStatus.SelectedValue = rtvSnP.SelectedNode.Value
        InitPaging(SecLevel:=rblViewType.SelectedValue, AddNewSheet:=True, PagingFunc:=DGPaging2.Paging.RegenPagingAndGrid)
    End Sub
    '--- End of Button and Combo/ListBox Event Handles Section ------
    '--- Other Functions/Subroutine Section -------------------------
    Private Function IsParentNode(ByVal nodeval As String) As Boolean
        Dim strSQL As String = String.Empty
        ' A stage is top level when its ParentID is null or 0.
        strSQL = "SELECT 1 FROM tblPJTProjectStages WHERE ItemKey = " & SQLQuotes(nodeval, DBType.DBStringN) & " AND ISNULL(ParentID, 0) = 0"
        ' The scalar is compared to 1 before conversion, so no matching row gives False.
        If NZInt(ExecSQLScalar(strSQL, 240, False, "") = 1, 0) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub fpsProjects_UpdateCommand(ByVal sender As Object, _
                                       ByVal e As FarPoint.Web.Spread.SpreadCommandEventArgs) _
                                       Handles fpsProjects.UpdateCommand
        Dim intSpreadRow As Integer = 0, intLastColumn As Integer = 0
        Dim strSQL As String = String.Empty, strKeyID As String = String.Empty
        Dim strDBVal As String = String.Empty
        Dim alDBCols As New ArrayList, alUpdateSPs As New ArrayList
        Dim strColName As String = String.Empty, strUpdateSP As String = String.Empty
        Dim strErr As String = String.Empty

        Try
            FileLog2("SalesListing(Admin)2->fpsProjects_UpdateCommand->1 Line inside Try block,timestamp:" & Format(Date.Now, "ddMMMyyyy HH:mm:ss.fff"), 0)
            alDBCols = ViewState("DBCols")
            alUpdateSPs = ViewState("UpdateSPs")
            ' CommandArgument holds the edited spread row; column 0 of that row supplies the key
            ' passed to each procedure.
            intSpreadRow = e.CommandArgument

            intLastColumn = e.EditValues.Count - 1

            For intCurrentColumn As Integer = 0 To intLastColumn
                ' Cells left as the Unchanged marker are skipped, so only edited cells cause a
                ' call.
                If Not e.EditValues(intCurrentColumn) Is FpSpread.Unchanged Then
                    strDBVal = e.EditValues(intCurrentColumn)
                    strUpdateSP = alUpdateSPs(intCurrentColumn)
                    strColName = alDBCols(intCurrentColumn)
                    strKeyID = NZStr(fpsProjects.Cells(intSpreadRow, 0).Value, "")
                    ' Columns with no update procedure in OtherData1 are not saved, and lblError says so.
                    If Len(strUpdateSP) > 0 Then
                        ' The procedure named in the column's OtherData1 gets the key, the new
                        ' value as a string, an empty string, the current time and the login ID,
                        ' in that order.
                        strSQL = "EXECUTE dbo." & strUpdateSP & " " & _
                            SQLQuotes(strKeyID, DBType.DBStringN) & ", " & _
                            SQLQuotes(strDBVal, DBType.DBStringN) & ",'',"
                        strSQL = strSQL & SQLQuotes(Date.Now, DBType.DBDateTime) & "," & GetCurrentLoginID()
                        ' Errors from each call are appended to strErr, and the loop carries on
                        ' with the remaining columns.
                        ExecSQLNonQuery(strSQL, 240, False, strErr)
                    Else
                        strErr &= "Column " & strColName & " could not be saved: it has no update procedure.<br>"
                    End If
                End If
            Next
            ' Skipped when any column fails. Cells already saved by then stay saved, and the
            ' page shows the error without rebuilding.
            lblError.Text &= strErr
            ' lblError was cleared in Page_Load, so it is empty here only when no column failed in
            ' this request.
            RefreshGridNTree = (Len(lblError.Text) = 0)
        Catch ex As Exception
            ' An exception replaces the label text and leaves RefreshGridNTree False, so nothing
            ' is rebuilt.
            lblError.Text = ex.Message
        End Try
    End Sub
    '--- End of Other Functions/Subroutine Section -----------------------------------
    Private Sub rblViewType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles rblViewType.SelectedIndexChanged
        LoadTree(rblViewType.SelectedValue)
        InitPaging(SecLevel:=rblViewType.SelectedValue, AddNewSheet:=True, PagingFunc:=DGPaging2.Paging.RegenPagingAndGrid)
    End Sub

    Protected Sub btnRefresh2_Click(sender As Object, e As EventArgs) Handles btnRefresh2.Click
        LoadTree(rblViewType.SelectedValue)
        InitPaging(SecLevel:=rblViewType.SelectedValue, AddNewSheet:=True, PagingFunc:=DGPaging2.Paging.RegenPagingAndGrid)
    End Sub

    Private Sub SalesListing_Admin_2_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' PreRender runs after the event handlers, so a rebuild here shows the saved values and
        ' the updated stage counts.
        If RefreshGridNTree = True Then
            LoadTree(rblViewType.SelectedValue)
            InitPaging(SecLevel:=rblViewType.SelectedValue, AddNewSheet:=True, PagingFunc:=DGPaging2.Paging.RegenPagingAndGrid)
        End If
    End Sub

    Private Sub fpsProjectsCreateButton(ByVal sender As Object, ByVal e As FarPoint.Web.Spread.CreateButtonEventArgs) Handles fpsProjects.CreateButton
        ' These command bar buttons are hidden; others keep their default visibility.
        If e.Command = "Print" Or e.Command = "Cancel" Or e.Command = "Clear" Or e.Command = "Paste" Or e.Command = "Copy" Or e.Command = "Next" Or e.Command = "Prev" Then
            e.Visible = False
        End If
    End Sub

    Protected Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        Dim dtAllData As DataTable
        Dim strSQL As String
        Try
            dtAllData = Nothing
            ' With no key in ViewState or nothing stored in Session, an empty query is passed on.
            Dim strAllDataKey As String = NZStr(ViewState("AllDataSQLKey"), "")
            strSQL = ""
            If Len(strAllDataKey) > 0 Then
                strSQL = NZStr(Session(strAllDataKey), "")
            End If
            ' The result is treated as true when nonzero; LoadTree uses the same call as a row
            ' count. Any other result logs the query instead of sending the file.
            If ExecSQLDR(strSQL, dtAllData, 240, False, "") Then
                SendCSV(dtAllData, "SalesAndProjectsListing.csv", True)
            Else
                FileLog2("SalesListing(Admin)2->btnExport_Click->AllDataSQL:" & strSQL, 0)
            End If
        Catch ex As Exception
            FileLog2("SalesListing(Admin)2->btnExport_Click->ex.Message:" & ex.Message, 0)
        End Try
    End Sub
End Class
