Imports IGWebAppSecure.Main
Imports iContact
Imports iControls
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports iKnowledgeBase

''' <summary>
''' Code-behind for a project picker results page: it lists the projects the current login may view
''' and returns a checked project either to the shortlist table or to the form of the window that
''' opened the popup.
''' </summary>
Public Class LSResult
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The error label is cleared on every request, postbacks included; query string values are
    ''' read only on first load and kept in ViewState so that later paging, sorting and checkbox
    ''' postbacks reuse them.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Do NOT use scripting due to user intervention 
        lblError.Text = ""

        ' Remove this so that LoadData are FORCED to get RecordCount 
        Me.ViewState.Remove("LastPID")

        If Not IsPostBack Then

            ' ReturnPickerValue branches on whether SID is numeric: numeric means the pick is
            ' stored in the shortlist, anything else means popup mode.
            Me.ViewState("SID") = HttpUtility.UrlDecode(Request.QueryString("sid"))

            ' 0-fit, 1-interest, 2-exact
            Me.ViewState("DISP") = HttpUtility.UrlDecode(Request.QueryString("disp"))

            If Request.QueryString("csid") <> "" Then

                Me.ViewState("CSID") = HttpUtility.UrlDecode(Request.QueryString("csid"))

                ' A positive CSID is pushed into the hidden hCSID field of the SearchBar frame and
                ' a negative one into hCLID; when NZInt yields 0, no script is registered, but the
                ' grid still loads.
                If NZInt(Me.ViewState("CSID"), 0) > 0 Then

                    ClientScript.RegisterClientScriptBlock(Me.GetType(), "ForceUpward", "<script>window.parent.frames['SearchBar'].document.getElementById('hCSID').value = " & NZInt(Me.ViewState("CSID"), 0) & ";</script>")
                ElseIf NZInt(Me.ViewState("CSID"), 0) < 0 Then
                    ClientScript.RegisterClientScriptBlock(Me.GetType(), "ForceUpward", "<script>window.parent.frames['SearchBar'].document.getElementById('hCLID').value = " & NZInt(Me.ViewState("CSID"), 0) & ";</script>")
                End If

                ' Default sort is Client ascending; dgResult_SortCommand later changes these two
                ' ViewState entries.
                Me.ViewState("strOrderBy") = "Client"
                Me.ViewState("strOrderDir") = " ASC"

                LoadData(DGPaging2.Paging.RegenPagingAndGrid)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the field list, joins, filter, grouping and ordering on a DGPaging2 instance and lets
    ''' GenGrid bind dgResult; PagingOpt selects the paging action.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging2.Paging = DGPaging2.Paging.RegenPagingAndGrid)

        Dim strSQL As String = "SELECT LookupKey, Description FROM tblPJTLookup WHERE LookupCat = 'Phase'"
        Dim dtData As New DataTable
        Dim drData As DataRow
        Dim DGPaging As New DGPaging2(Me.dgResult, Me.pnlPaging, lblError)

        DGPaging.strFields = "vwPJTProjects.ProjectID, Type, Title, Client, Status"

        ' TABLES
        If ExecSQLDR(strSQL, dtData) > 0 Then
            ' Each Phase lookup row adds one branch, so two rows give ", CASE WHEN d1 THEN 'k1'
            ' WHEN d2 THEN 'k2' ELSE Status END AS Phases"; the Description is inserted unquoted
            ' as the WHEN condition.
            With DGPaging
                .strFields &= ", CASE"

                For Each drData In dtData.Rows
                    .strFields &= " WHEN " & NZStr(drData("Description"), "") & " THEN " & SQLQuotes(NZStr(drData("LookupKey"), ""), DBType.DBStringN)
                Next
                .strFields &= " ELSE Status END AS Phases"
            End With
        Else
            ' With no lookup rows, Status is aliased as Phases so the Phases column exists in both
            ' cases.
            With DGPaging
                .strFields &= ", Status AS Phases"
            End With

        End If

        ' The shortlist join is added for every CSID except -1; the security join matches
        ' view-permission rows against Session("recipientstring"), and the roles join matches the
        ' login's roles.
        DGPaging.strFrom = "vwPJTProjects" &
                            IIf(NZInt(Me.ViewState("CSID"), 0) <> -1, " INNER JOIN tblPJTShortlist ON tblPJTShortlist.ProjectID = vwPJTProjects.ProjectID", "") &
                            " LEFT OUTER JOIN tblPJTProjectSecurity PS ON PS.ProjectID = vwPJTProjects.ProjectID " &
                            "AND PS.ModName = 'iProject' AND PS.Permission = " & Permission.View & " AND " & Session("recipientstring") &
                            " LEFT OUTER JOIN tblPJTProjectRoles PR ON vwPJTProjects.ProjectID = PR.ProjectID AND " & iContact.iContact.GetRolecipientString2("PR.RoleID", -1)
        ' A project is listed only when either a security row or a role row matched.
        DGPaging.strWhere = "(PS.ProjectID IS NOT NULL OR PR.ProjectID IS NOT NULL)"

        If NZInt(Me.ViewState("CSID"), 0) <> -1 Then

            ' CSID values below -1 are mapped to SearchID -1, so CSID -5 filters on SearchID = -1
            ' and CSID 7 on SearchID = 7; rows are also limited to the current login.
            DGPaging.strWhere &= " AND (SearchID = " & IIf(NZInt(Me.ViewState("CSID"), 0) < -1, -1, NZInt(Me.ViewState("CSID"), 0)) & " AND tblPJTShortlist.LoginID = " & GetCurrentLoginID & ")"

        End If

        DGPaging.strKeyField = "vwPJTProjects.ProjectID"

        ' The joins can return several rows per project, and grouping collapses them back to one
        ' row each.
        DGPaging.strGroupBy = "vwPJTProjects.ProjectID, Type, Title, Client, Status, Phase"
        ' Example: Client with " ASC" gives "Client ASC, vwPJTProjects.ProjectID ASC"; the key is
        ' appended as a tie-breaker unless it is already the sort column.
        DGPaging.strOrderBy = Me.ViewState("strOrderBy") & Me.ViewState("strOrderDir") & IIf(Me.ViewState("strOrderBy") <> DGPaging.strKeyField, ", " & DGPaging.strKeyField & Me.ViewState("strOrderDir"), "")
        DGPaging.GenGrid(PagingOpt, False, -1)

        ' The grid is shown only when GenGrid left the paging panel visible.
        dgResult.Visible = pnlPaging.Visible

        ' A single result on page 1 is picked automatically with index 0, which skips the manual
        ' checkbox step.
        If dgResult.Items.Count = 0 Then
            lblError.Text = "No matching records for your search criteria."
        ElseIf dgResult.Items.Count = 1 And cmbPage.SelectedValue = "1" Then
            ' Only 1 search result so as to move past picker into "2nd stage pseudo-categories" of Contact Level or Setup code
            ReturnPickerValue()
        End If
    End Sub

    ''' <summary>
    ''' The row key is stored in the checkbox tooltip because CheckChange reads it back to know
    ''' which project to remove when the box is unchecked.
    ''' </summary>
    Private Sub dgResult_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResult.ItemDataBound

        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then

            CType(e.Item.FindControl("cbxPick"), CheckBox).ToolTip = e.Item.DataItem(dgResult.DataKeyField)

        End If
    End Sub

    ''' <summary>
    ''' The handler is attached in ItemCreated, which runs again when the grid is rebuilt on
    ''' postback, so CheckedChanged can still be raised for each row's checkbox.
    ''' </summary>
    Private Sub dgResult_ItemCreated(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResult.ItemCreated

        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then

            AddHandler CType(e.Item.FindControl("cbxPick"), CheckBox).CheckedChanged, AddressOf CheckChange

        End If
    End Sub

    Private Sub CheckChange(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If CType(sender, CheckBox).Checked Then
            ' The checkbox's parent is the table cell and that cell's parent is the DataGridItem,
            ' whose ItemIndex selects the row in DataKeys and Items.
            ReturnPickerValue(CType(CType(sender, CheckBox).Parent.Parent, System.Web.UI.WebControls.DataGridItem).ItemIndex)
        Else
            RemovePickerValue(CType(sender, CheckBox).ToolTip)
        End If
    End Sub


    ''==================
    '' Paging
    ''==================

    Private Sub FirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        ' Each paging button reloads the grid with its own paging action; the sort state in
        ' ViewState is kept.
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
        ' Choosing a page from the dropdown rebuilds only the grid, not the paging controls.
        LoadData(DGPaging2.Paging.RegenGridOnly)
    End Sub


    ''==================
    '' Scripting
    ''==================

    Private Sub ReturnPickerValue(Optional ByVal dgIndex As Integer = 0)
        Dim strSQL As String
        Dim strScript, strValueToPick As String

        ' In shortlist mode, one row is inserted for the login, the picked key and the numeric
        ' SID.
        If IsNumeric(Me.ViewState("SID")) Then

            ' Insert value into shortlist table so that it can now be visible and available on the ContactExplorer component
            strSQL = "INSERT INTO tblPJTShortlist (LoginID, ProjectID, SearchID) " & _
                    "VALUES(" & GetCurrentLoginID & ", " & SQLQuotes(dgResult.DataKeys(dgIndex), DBType.DBStringN) & ", " & Me.ViewState("SID") & ")"
            ' Anything other than exactly one affected row is reported to the user as a
            ' client-side alert.
            If ExecSQLNonQuery(strSQL) <> 1 Then
                strScript = "alert('Error inserting picker result to shortlist table');"
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "ReturnValue", "<script>" & strScript & "</script>")
            End If

        Else
            ' This is a temporary Picus, so we have to first clear the table of records...

            strSQL = "DELETE FROM tblPJTShortlist WHERE (SearchID > 0 or SearchID = -1) AND LoginID = " & GetCurrentLoginID
            ' The result of this delete is not checked, so a user with no earlier rows goes on
            ' without error.
            ExecSQLNonQuery(strSQL)

            ' DISP values below ProjectID show the title from cell 3; for Both, the key is
            ' appended, so the title "A &amp; B" with key 42 becomes "A & B (42)"; ChrW(160) is
            ' replaced because a decoded &nbsp; becomes that character.
            If CInt(Me.ViewState("DISP")) < iProjectPickerTextBox.DisplayType.ProjectID Then
                ' The cell holds the title as HTML ("&amp;" for "&", "&nbsp;" for an empty title), so it is decoded.
                strValueToPick = Trim(Replace(HttpUtility.HtmlDecode(dgResult.Items(dgIndex).Cells(3).Text), ChrW(160), " ")) &
                                    IIf(CInt(Me.ViewState("DISP")) = iProjectPickerTextBox.DisplayType.Both, " (" & dgResult.DataKeys(dgIndex) & ")", "")
            Else
                strValueToPick = dgResult.DataKeys(dgIndex)
            End If

            ' Tid and hid are encoded as quoted JavaScript string literals so they can be used
            ' directly as form element indexes.
            Dim strTid As String = HttpUtility.JavaScriptStringEncode(HttpUtility.UrlDecode(Request.QueryString("Tid")), True)
            Dim strHid As String = HttpUtility.JavaScriptStringEncode(HttpUtility.UrlDecode(Request.QueryString("hid")), True)

            strScript = "<script>"
            ' The values are written only when an opener exists and has the Tid field; the closing
            ' braces added later end both checks, and the popup closes in every case.
            strScript &= "if (window.parent.opener != null) {" &
                         "if (window.parent.opener.document.forms[0][" & strTid & "] != null) {" &
                         "window.parent.opener.document.forms[0][" & strTid & "].value = '" & ScriptQuotes(Trim(strValueToPick)) & "';"
            strScript &= "window.parent.opener.document.forms[0][" & strHid & "].value = '" & ScriptQuotes(CStr(dgResult.DataKeys(dgIndex))) & "';"

            ' An optional dtb field name receives the same display text as the Tid field.
            If Len(Request.QueryString("dtb")) > 0 Then
                strScript &= "window.parent.opener.document.forms[0][" & HttpUtility.JavaScriptStringEncode(HttpUtility.UrlDecode(Request.QueryString("dtb")), True) & "].value='" & ScriptQuotes(Trim(strValueToPick)) & "';"
            End If

            ' With PB=y, the opener posts back, naming the Tid field as the event target.
            If Request.QueryString("PB") = "y" Then
                strScript &= " window.parent.opener.__doPostBack(" & strTid & ",'');"
            End If

            ' Close browser lookup/popup
            strScript &= "}}window.parent.close();"
            strScript &= "</script>"

            ' "ReturnValue" is the same key as the insert-error alert; ClientScriptManager keeps
            ' only the first script registered with a given type and key.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "ReturnValue", strScript)
        End If
    End Sub

    Private Sub RemovePickerValue(ByVal ProjectID As String)
        ' Only this project's row for the current login is removed, and only rows with SearchID
        ' above 0 or equal to -1.
        Dim strSQL As String = "DELETE FROM tblPJTShortlist WHERE (SearchID > 0 or SearchID = -1) AND LoginID = " & GetCurrentLoginID &
                                " AND ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN)

        ' The delete is expected to affect exactly one row; zero or several matches raise the
        ' alert.
        If ExecSQLNonQuery(strSQL) <> 1 Then
            Dim strScript As String = "alert('Error deleting picker result from shortlist table');"
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "ReturnValue", "<script>" & strScript & "</script>")
        End If
    End Sub

    ''' <summary>
    ''' Clicking the current sort column toggles ASC and DESC; clicking a new column sorts it
    ''' ascending and rebuilds paging from scratch.
    ''' </summary>
    Private Sub dgResult_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgResult.SortCommand
        If Me.ViewState("strOrderBy") = e.SortExpression Then
            Me.ViewState("strOrderDir") = IIf(Me.ViewState("strOrderDir") = " ASC", " DESC", " ASC")
        Else
            Me.ViewState("strOrderBy") = e.SortExpression
            Me.ViewState("strOrderDir") = " ASC"
        End If

        LoadData(DGPaging2.Paging.RegenPagingAndGrid)
    End Sub

End Class
