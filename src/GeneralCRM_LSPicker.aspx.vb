Imports System.Web
Imports System.Web.HttpUtility
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports IGWebAppSecure.Main

''' <summary>
''' Builds per-login shortlists of projects in tblPJTShortlist and points the parent's SearchResult
''' frame at the results page, whose path arrives as the bp query value. Searches form a numbered
''' chain held in hCSID: each search writes its matches under the next SearchID, and every step
''' after the first inner-joins the previous step's rows, so each step narrows the last. The list
''' filters write a separate set under SearchID -1, tracked by hCLID. Page_Load fills the dropdowns
''' before UserSettings restores saved selections from a cookie, then rebuilds the shortlist rows
''' and, when resuming a chain, reloads the results frame through SendData.
''' </summary>
Public Class LSPicker
    Inherits System.Web.UI.Page


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If (Not IsPostBack) Then
            ' hCSID is the number of the last completed search step; a gsid value resumes that
            ' chain, and without one it is 0 (no search yet).
            hCSID.Value = IIf(Request.QueryString("gsid") <> "", UrlDecode(Request.QueryString("gsid")), 0)
            hCLID.Value = -1 ' default to no list

            ' ViewState carries these across postbacks: SID is an extra SearchID removed by both
            ' reset routines, CID prefixes the cookie keys, and BP is the results page path
            ' written into client script.
            ViewState("SID") = UrlDecode(Request.QueryString("sid"))
            ViewState("CID") = UrlDecode(Request.QueryString("cid"))
            ViewState("BP") = UrlDecode(Request.QueryString("bp"))

            btnViewTog.Attributes.Add("onClick", "ChangeDisplay(this);return false;")
            ' Before posting back, the client swaps the BP part of the results frame's URL for
            ' PleaseWait.aspx, so that frame shows the wait page while the server runs the query.
            btnSearch.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & JavaScriptStringEncode(CStr(ViewState("BP"))) & "','PleaseWait.aspx');")

            ddlLTitleFilter.Attributes.Add("onChange", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & JavaScriptStringEncode(CStr(ViewState("BP"))) & "','PleaseWait.aspx');")

            ddlLPhaseFilter.ConnectionString = ConnStr
            ddlSPhaseFilter.ConnectionString = ConnStr
            ' Populate has to run before any selection is set, since SelectedValue and FindByText
            ' can only match items that already exist.
            ddlLPhaseFilter.Populate(True, "All", "")
            ddlSPhaseFilter.Populate(True, "All", "")
            ' The Phase query value is matched by display text, not by value; if no item has that
            ' text the selection is left as it is.
            If Not ddlLPhaseFilter.Items.FindByText(UrlDecode(Request.QueryString("Phase"))) Is Nothing Then
                ddlLPhaseFilter.SelectedValue = ddlLPhaseFilter.Items.FindByText(UrlDecode(Request.QueryString("Phase"))).Value
            End If
            If Not ddlSPhaseFilter.Items.FindByText(UrlDecode(Request.QueryString("Phase"))) Is Nothing Then
                ddlSPhaseFilter.SelectedValue = ddlSPhaseFilter.Items.FindByText(UrlDecode(Request.QueryString("Phase"))).Value
            End If
            ddlLPhaseFilter.Attributes.Add("onChange", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & JavaScriptStringEncode(CStr(ViewState("BP"))) & "','PleaseWait.aspx');")
            ddlSearch1.ConnectionString = ConnStr
            ddlSearch2.ConnectionString = ConnStr
            ddlSearch1.Populate(True, "Select Search Category", "")
            ddlSearch2.Populate(True, "Select Search Category", "")

            ' Restoring runs after population so the stored values can match list items.
            UserSettings(False)

            ' With gsid=3, ResetSearch removes this login's steps 4 and up and keeps 1 to 3, so
            ' the resumed chain stays intact.
            ResetSearch()
            ShowList()

            If hCSID.Value <> 0 Then
                SendData(hCSID.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes this login's rows with SearchID above hCSID, plus the SID rows when SID is set. List
    ''' rows (-1) are below any hCSID of 0 or more and survive. Val turns non-numeric text into 0.
    ''' </summary>
    Private Sub ResetSearch()
        ' reset shortlist table
        ExecSQLNonQuery("DELETE FROM tblPJTShortlist WHERE (SearchID > " & Val(hCSID.Value) _
                & IIf(ViewState("SID") = "", "", " OR SearchID = " & Val(CStr(ViewState("SID")))) _
                & ") AND LoginID = " & GetCurrentLoginID, 240, False, "")
    End Sub

    ''' <summary>
    ''' Deletes only the list rows (-1) and the SID rows; the search chain is left alone.
    ''' </summary>
    Private Sub ResetList()
        ' reset shortlist table
        ExecSQLNonQuery("DELETE FROM tblPJTShortlist WHERE (SearchID = -1" _
                & IIf(ViewState("SID") = "", "", " OR SearchID = " & Val(CStr(ViewState("SID")))) _
                & ") AND LoginID = " & GetCurrentLoginID, 240, False, "")
    End Sub

    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        ' A search needs at least one category with non-blank text, a one-character title filter
        ' or a phase filter; otherwise an alert is shown and the results frame is reloaded
        ' unchanged.
        If ((ddlSearch1.SelectedValue <> "") And (Trim(txtSearch1.Text) <> "")) Or _
         ((ddlSearch2.SelectedValue <> "") And (Trim(txtSearch2.Text) <> "")) Or Len(ddlSTitleFilter.SelectedValue) = 1 Or Len(ddlSPhaseFilter.SelectedValue) > 0 Then
            Dim ddl As DropDownList
            Dim corev() As String
            Dim strWhere As String = String.Empty
            Dim strRoleWhere As String = String.Empty
            Dim strDataWhere As String = String.Empty
            Dim txt As TextBox
            Dim ct As Integer
            For ct = 1 To 2
                ddl = Page.FindControl("ddlSearch" & ct)
                txt = Page.FindControl("txtSearch" & ct)
                If (ddl.SelectedValue <> "") And (Trim(txt.Text) <> "") Then
                    ' Category values are a four-character prefix followed by pipe-separated
                    ' parts; the prefix chooses which table the text is matched against.
                    Select Case Left(ddl.SelectedValue, 4)
                        Case "tlk|"
                            strWhere &= " AND " & GetStrWhere(Regex.Split(Mid(ddl.SelectedValue, 5), "\|"), txt.Text, iProjectPickerTextBox.Matching.LikeMatch, True, False)
                        Case "tpr|"
                            ' InStr from position 5 finds the pipe after the role type. For
                            ' "tpr|Owner|A|B", the role type is "Owner" and fields "A" and "B" are
                            ' matched against the text.
                            strRoleWhere &= " AND (RoleType = " & SQLQuotes(Regex.Split(Mid(ddl.SelectedValue, 5), "\|")(0), DBType.DBStringN) & " AND " & GetStrWhere(Regex.Split(Mid(ddl.SelectedValue, InStr(5, ddl.SelectedValue, "|") + 1), "\|"), txt.Text, iProjectPickerTextBox.Matching.LikeMatch, True, False) & ")"
                        Case "tfn|", "fns|"
                            ' corev(0) is the field name and corev(1) the match mode. tfn|
                            ' compares FieldName with =, while fns| uses LIKE.
                            corev = Regex.Split(Right(ddl.SelectedValue, Len(ddl.SelectedValue) - 4), "\|")
                            strDataWhere &= " AND (FieldName " & IIf(Left(ddl.SelectedValue, 4) = "tfn|", "=", "LIKE") & " " & SQLQuotes(corev(0), DBType.DBStringN)
                            Select Case NZInt(corev(1), 0)
                                Case 1
                                    ' In mode 1, text that parses as a date is reduced to
                                    ' abbreviated month and year, so any FieldData containing that
                                    ' month-year text matches.
                                    If IsDate(txt.Text) Then
                                        strDataWhere &= " AND FieldData like " & SQLQuotes("%" & Format(CDate(txt.Text), "MMM yyyy") & "%", DBType.DBStringN) & ")"
                                    Else
                                        strDataWhere &= " AND FieldData like " & SQLQuotes("%" & txt.Text & "%", DBType.DBStringN) & ")"
                                    End If
                                Case 2
                                    strDataWhere &= " AND FieldData = " & SQLQuotes(txt.Text, DBType.DBStringN) & ")"
                                Case Else
                                    strDataWhere &= " AND FieldData like " & SQLQuotes("%" & txt.Text & "%", DBType.DBStringN) & ")"
                            End Select
                    End Select
                End If
            Next
            ' Each fragment starts with " AND " (5 characters), so Len > 5 means something was
            ' added and Mid from 6 drops the leading AND. When both categories are role
            ' categories, their conditions are ANDed inside one subquery, so a single role row
            ' must satisfy both.
            If Len(strRoleWhere) > 5 Then
                strWhere &= " AND (vwPJTProjects.ProjectID IN (SELECT DISTINCT ProjectID FROM vwPJTProjectRoles WHERE " & Mid(strRoleWhere, 6) & "))"
            End If
            If Len(strDataWhere) > 5 Then
                strWhere &= " AND (vwPJTProjects.ProjectID IN (SELECT DISTINCT ProjectID FROM tblPJTProjectData WHERE " & Mid(strDataWhere, 6) & "))"
            End If
            ' A one-character title value is a starts-with filter on Title.
            If Len(ddlSTitleFilter.SelectedValue) = 1 Then
                strWhere &= " AND (Title Like '" & ddlSTitleFilter.SelectedValue & "%')"
            End If
            If Len(ddlSPhaseFilter.SelectedValue) > 0 Then
                ' The phase value is inserted as a ready-made SQL condition.
                strWhere &= " AND (" & ddlSPhaseFilter.SelectedValue & ")"
            End If
            ' Option 1 restarts the chain: hCSID becomes 0, and after the increment the new step
            ' is 1, which joins no earlier step.
            If rblSearchOptions.SelectedValue = 1 Then
                ' new field search
                hCSID.Value = 0
            End If
            ' Steps beyond the current one are cleared before writing. With hCSID=2 after going
            ' back, rows 3 and up are deleted, hCSID becomes 3, and step 3 is rebuilt from step 2.
            ResetSearch()
            Dim strSQL As String
            Dim retVal As Integer
            hCSID.Value += 1

            ' A project is kept only when the view-permission join or the role join finds a row;
            ' GROUP BY gives one row per project even when several security or role rows match.
            strSQL = "INSERT INTO tblPJTShortlist (LoginID, ProjectID, SearchID) SELECT " & GetCurrentLoginID & ", vwPJTProjects.ProjectID, " & hCSID.Value & " FROM vwPJTProjects" _
                    & IIf(hCSID.Value = 1, "", " INNER JOIN tblPJTShortlist ON tblPJTShortlist.ProjectID = vwPJTProjects.ProjectID AND tblPJTShortlist.LoginID = " & GetCurrentLoginID & " AND tblPJTShortlist.SearchID = " & hCSID.Value - 1) _
                    & " LEFT OUTER JOIN tblPJTProjectSecurity ON vwPJTProjects.ProjectID = tblPJTProjectSecurity.ProjectID AND tblPJTProjectSecurity.ModName = 'iProject' AND Permission = " & Permission.View & " AND " & Session("recipientstring") _
                    & " LEFT OUTER JOIN tblPJTProjectRoles ON tblPJTProjectRoles.ProjectID = vwPJTProjects.ProjectID AND " & iContact.iContact.GetRolecipientString2("tblPJTProjectRoles.RoleID", -1) _
                    & " WHERE (tblPJTProjectSecurity.ProjectID IS NOT NULL OR tblPJTProjectRoles.ProjectID IS NOT NULL)" & strWhere _
                    & " GROUP BY vwPJTProjects.ProjectID"
            retVal = ExecSQLNonQuery(strSQL, 240, False, "")

            ' When fewer than 2 rows are inserted, the option is switched to 1, so the next search
            ' starts a new chain instead of refining this step.
            If retVal < 2 Then rblSearchOptions.SelectedValue = 1

            ' The panels collapse only when something was found and the auto-hide box is ticked.
            SendData(hCSID.Value, retVal > 0 And cbxAHide.Checked)
        Else
            ClientScript.RegisterClientScriptBlock(Me.GetType, "ErrorSearch", "<script>alert('Please select a search criteria to perform search');</script>")
            SendData(hCSID.Value)
        End If
    End Sub

    Private Sub UpdateDisplay(ByVal Hide As Boolean)
        If Hide Then
            btnViewTog.Text = "Show"
            pnSearch.Style.Add("display", "none")
            pnTabs.Style.Add("display", "none")
            pnList.Style.Add("display", "none")
            ' Hiding also shrinks the parent frame frmTop to 39px so only the toggle bar remains
            ' visible.
            ClientScript.RegisterStartupScript(Me.GetType, "HidePanel", "<script>window.parent.document.getElementById('frmTop').style.height='39px';</script>")
        Else
            btnViewTog.Text = "Hide"
            pnSearch.Style.Remove("display")
            pnTabs.Style.Remove("display")
            pnList.Style.Remove("display")
        End If
    End Sub

    ''' <summary>
    ''' Builds the results URL from BP, the SearchBar frame's query string and, when CSID is
    ''' nonzero, &amp;csid=CSID. If the result has no '?', the first '&amp;' becomes '?'. For
    ''' example, BP "R.aspx", an empty search and CSID 3 give "R.aspx&amp;csid=3", which becomes
    ''' "R.aspx?csid=3". Both branches register under the key "ShowResult".
    ''' </summary>
    Private Sub SendData(Optional ByVal CSID As Integer = 0, Optional ByVal Hide As Boolean = False)
        UpdateDisplay(Hide)
        If CSID <> 0 Then
            ClientScript.RegisterStartupScript(Me.GetType, "ShowResult", "<script>var newpage = '" & JavaScriptStringEncode(CStr(ViewState("BP"))) & "' + window.parent.frames['SearchBar'].document.location.search" _
                            & IIf(CSID <> 0, " + '&csid=" & CSID & "'", "") & ";window.parent.frames['SearchResult'].document.location.href = ((newpage.indexOf('?')==-1)?newpage.replace(/\&/,'?'):newpage);</script>")
        Else
            ClientScript.RegisterStartupScript(Me.GetType, "ShowResult", "<script>var newpage = '" & JavaScriptStringEncode(CStr(ViewState("BP"))) & "' + window.parent.frames['SearchBar'].document.location.search;window.parent.frames['SearchResult'].document.location.href = ((newpage.indexOf('?')==-1)?newpage.replace(/\&/,'?'):newpage);</script>")
        End If
    End Sub

    Private Sub ddlLFilter_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlLTitleFilter.SelectedIndexChanged, ddlLPhaseFilter.SelectedIndexChanged
        Dim retVal As Integer = ShowList()

        ' hCLID is passed as csid, so the results page receives -1 when no list filter is set and
        ' -2 when a list was built.
        SendData(hCLID.Value, retVal > 0 And cbxAHide.Checked)
    End Sub

    ''' <summary>
    ''' Always clears the list rows first. With neither list filter set, it sets hCLID to -1 and
    ''' returns 1 without inserting. Otherwise it inserts the visible matching projects under
    ''' SearchID -1 and returns ExecSQLNonQuery's result, which the caller compares with 0.
    ''' </summary>
    Private Function ShowList() As Integer
        ResetList()

        If Len(ddlLTitleFilter.SelectedValue) <> 1 And Len(ddlLPhaseFilter.SelectedValue) = 0 Then
            hCLID.Value = -1
            Return 1
        End If

        ' set cliList id
        hCLID.Value = -2
        Dim strWhere As String = String.Empty

        If Len(ddlLTitleFilter.SelectedValue) = 1 Then
            strWhere &= " AND (Title Like '" & ddlLTitleFilter.SelectedValue & "%')"
        End If
        If Len(ddlLPhaseFilter.SelectedValue) > 0 Then
            strWhere &= " AND (" & ddlLPhaseFilter.SelectedValue & ")"
        End If

        Dim sSQL As String
        sSQL = "INSERT INTO tblPJTShortlist (LoginID, ProjectID, SearchID) SELECT " & GetCurrentLoginID & ", vwPJTProjects.ProjectID, -1 FROM vwPJTProjects" _
                & " LEFT OUTER JOIN tblPJTProjectSecurity PS ON vwPJTProjects.ProjectID = PS.ProjectID AND PS.ModName = 'iProject' AND PS.Permission = " & Permission.View _
                & " AND " & Session("recipientstring") _
                & " LEFT OUTER JOIN tblPJTProjectRoles PR ON PR.ProjectID = vwPJTProjects.ProjectID AND " & iContact.iContact.GetRolecipientString2("PR.RoleID", -1) _
                & " WHERE (PS.ProjectID IS NOT NULL OR PR.ProjectID IS NOT NULL)" & strWhere _
                & " GROUP BY vwPJTProjects.ProjectID"
        Return ExecSQLNonQuery(sSQL, 240, False, "")
    End Function

    Private Sub lbnSetDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnSetDefault.Click
        UserSettings(True)
    End Sub

    ''' <summary>
    ''' The cookie is named "iContact" plus the login id, and each key is prefixed with CID so each
    ''' CID keeps its own set of selections. Under On Error Resume Next, a failing line is skipped
    ''' and the remaining lines still run, for example when a stored value no longer exists in its
    ''' list.
    ''' </summary>
    Private Sub UserSettings(ByVal Save As Boolean)
        On Error Resume Next
        Dim c As HttpCookie
        If Save Then
            c = Request.Cookies("iContact" & GetCurrentLoginID)
            If c Is Nothing Then c = New HttpCookie("iContact" & GetCurrentLoginID)

            c.Values.Item(ViewState("CID") & "dd1") = ddlSearch1.SelectedValue
            c.Values.Item(ViewState("CID") & "dd2") = ddlSearch2.SelectedValue
            c.Values.Item(ViewState("CID") & "dd3") = ddlSTitleFilter.SelectedValue
            c.Values.Item(ViewState("CID") & "dd4") = ddlSPhaseFilter.SelectedValue
            c.Values.Item(ViewState("CID") & "dd5") = ddlLTitleFilter.SelectedValue
            c.Values.Item(ViewState("CID") & "dd6") = ddlLPhaseFilter.SelectedValue
            c.Values.Item(ViewState("CID") & "cbxa") = cbxAHide.Checked

            ' A 50-year expiry keeps the saved defaults across sessions.
            c.Expires = DateTime.Now.AddYears(50)
            Response.Cookies.Add(c)
        Else
            c = Request.Cookies("iContact" & GetCurrentLoginID())
            If Not c Is Nothing Then
                ddlSearch1.SelectedValue = c.Values.Item(ViewState("CID") & "dd1")
                ddlSearch2.SelectedValue = c.Values.Item(ViewState("CID") & "dd2")
                ddlSTitleFilter.SelectedValue = c.Values.Item(ViewState("CID") & "dd3")
                ddlSPhaseFilter.SelectedValue = c.Values.Item(ViewState("CID") & "dd4")
                ddlLTitleFilter.SelectedValue = c.Values.Item(ViewState("CID") & "dd5")
                ddlLPhaseFilter.SelectedValue = c.Values.Item(ViewState("CID") & "dd6")
                cbxAHide.Checked = c.Values.Item(ViewState("CID") & "cbxa")
            End If
        End If
        c = Nothing
    End Sub
End Class
