' Builds a project listing from query-string filters and sends it as an HTML table that the
' browser hands to Excel as an .xls download. Page_Load prepares the response, calls LoadAdminPL,
' renders only the rptProjects repeater and ends the response. LoadAdminPL runs its queries in
' order: the custom field list, the project rows, and then event and task counts, field values and
' staff, the last three limited to the project keys that GetKeysString gathers. These tables stay
' in page fields so that rptProjects_ItemDataBound, fired during DataBind, can look up each
' project's cells in them, which is why they must all be loaded before binding.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports IGWebAppSecure
Imports iContact
Public Class PLADownload
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Filled by LoadAdminPL and read by rptProjects_ItemDataBound; dtODHeader fixes the column
    ''' order for both the header row and every project row.
    ''' </summary>
    Protected dtODHeader As DataTable, dtODItem As DataTable, dtStaffs As DataTable, dtETItem As DataTable

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        '
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The download is produced only on the first request; a postback renders nothing here.
        If Not IsPostBack Then
            ' Clearing first keeps any output written so far out of the file, so the download
            ' holds only the table.
            System.Web.HttpContext.Current.Response.Clear()
            ' Buffering holds the body back, so the Content-Length header can still be added after
            ' the Write below.
            System.Web.HttpContext.Current.Response.Buffer = True
            System.Web.HttpContext.Current.Response.ContentEncoding = System.Text.Encoding.UTF8
            System.Web.HttpContext.Current.Response.Charset = ""
            ' The file name uses the decoded Status or "Pending" when Status is absent, then the
            ' current date as yyyyMMdd; for Status "Open" it reads ProjectListing(Admin)_Open_
            ' followed by eight digits and .xls.
            System.Web.HttpContext.Current.Response.AddHeader("Content-Disposition", "attachment; filename=" & "ProjectListing(Admin)_" & IIf(Request.QueryString("Status") = "", "Pending", HttpUtility.UrlDecode(Request.QueryString("Status"))) & "_" & Format(Now(), "yyyyMMdd") & ".xls")

            System.Web.HttpContext.Current.Response.ContentType = "application/vnd.ms-excel"
            ' Must run before rendering, because it binds rptProjects and fills the tables its row
            ' handler reads.
            LoadAdminPL()

            Dim stringWrite As New System.IO.StringWriter()
            Dim htmlWrite As New HtmlTextWriter(stringWrite)
            ' Only the repeater is rendered into the string, not the rest of the page.
            rptProjects.RenderControl(htmlWrite)

            System.Web.HttpContext.Current.Response.Write(stringWrite.ToString())

            ' The length is counted in UTF-8 to match the encoding set above.
            System.Web.HttpContext.Current.Response.AddHeader("Content-Length", CStr(System.Text.Encoding.UTF8.GetByteCount(stringWrite.ToString)))
            ' Ending here stops the page so that no further markup is appended to the file.
            System.Web.HttpContext.Current.Response.End()

        End If

    End Sub



    ''' <summary>
    ''' Every filter comes from the query string: PJType, LID, Status, PJTypeF, Type, SortBy and
    ''' SortDir. strErrMsg is never changed, so the returned string is always empty.
    ''' </summary>
    Private Function LoadAdminPL() As String
        Dim strErrMsg As String = ""
        Dim strSQL As String
        Dim strKeys As String
        Dim dt As DataTable
        Dim strCond As String

        '--- Generate Field List
        strSQL = "SELECT FN.FieldName, FN.FieldType FROM tblPJTFieldNames FN" & IIf(Len(Request.QueryString("PJType")) > 0, " INNER JOIN tblPJTTypeFieldNames TFN ON FN.FieldName = TFN.FieldName " &
                                                                                  "WHERE ProjectType = " & SQLQuotes(HttpUtility.UrlDecode(Request.QueryString("PJType")), DBType.DBStringN), "") _
                                                                            & " ORDER BY FN.FieldName"
        ' Field names come back sorted by name, and each one becomes a spreadsheet column in this
        ' order.
        dtODHeader = New DataTable
        ExecSQLDR(strSQL, dtODHeader, 240, False, "")

        ' UserQueue 
        Dim strMainCond As String = ""
        Dim strQueueCond As String = ""
        Dim strJoin As String = ""
        ' A LID above zero limits projects to that login's roles. strMainCond is kept so that the
        ' event and task queries below apply the same role filter.
        If NZInt(Request.QueryString("LID"), 0) > 0 Then
            strMainCond = " AND " & iContact.iContact.GenerateRolecipientString2(CInt(Request.QueryString("LID")), "RoleID", -1, Nothing)
            strJoin = " INNER JOIN tblPJTProjectRoles R ON P.ProjectID = R.ProjectID AND R.Job = J.Job" & strMainCond
        End If

        ' When LID differs from the current login, including an absent LID read as 0, projects are
        ' limited to those the current login may view.
        If NZInt(Request.QueryString("LID"), 0) <> GetCurrentLoginID() Then
            strJoin &= " LEFT OUTER JOIN tblPJTProjectSecurity S ON P.ProjectID = S.ProjectID AND ModName = " & SQLQuotes("iProject", DBType.DBStringN) & " AND Permission = " & Permission.View
            strJoin &= " AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "Target")
            ' Both joins are outer, so a project survives only through strQueueCond below: it
            ' needs a View grant in tblPJTProjectSecurity or a role the current login holds on the
            ' project's job.
            strJoin &= " LEFT OUTER JOIN tblPJTProjectRoles MyRole ON P.ProjectID = MyRole.ProjectID AND MyRole.Job = J.Job AND " & iContact.iContact.GetRolecipientString2("MyRole.RoleID", -1)
            ' strCond gathers the status, type and queue conditions, each starting with " AND ",
            ' and Mid from position 6 strips the first five characters; with no conditions it is
            ' empty and no WHERE is added.
            strQueueCond = " AND (S.ProjectID IS NOT NULL OR MyRole.ProjectID IS NOT NULL)"
        End If

        ' Status
        strCond = Mid(IIf(Len(Request.QueryString("Status")) > 0, " AND Status = " & SQLQuotes(HttpUtility.UrlDecode(Request.QueryString("Status")), DBType.DBStringN), "") _
                & IIf(Len(Request.QueryString("PJType")) > 0, " AND Type = " & SQLQuotes(HttpUtility.UrlDecode(Request.QueryString("PJType")), DBType.DBStringN), "") _
                & strQueueCond, 6)

        ' Only job rows with an empty Job are joined. PJTypeF matches type descriptions by prefix
        ' through LIKE. A given Status is matched on the lookup key; without one, getTypeCond
        ' builds the status condition from the numeric Type parameter.
        strSQL = " FROM (tblPJTProjects P INNER JOIN tblPJTProjectJobs J ON P.ProjectID = J.ProjectID AND J.Job = ''" _
                & " INNER JOIN tblPJTLookup LKPT ON J.Type = LKPT.LookupKey AND LKPT.LookupCat = N'ProjectType'" _
                        & IIf(Len(Request.QueryString("PJTypeF")) > 0, " AND LKPT.Description LIKE " & SQLQuotes(HttpUtility.UrlDecode(Request.QueryString("PJTypeF")) & "%", DBType.DBStringN), "") _
                & " INNER JOIN tblPJTLookup LKPS ON P.Status = LKPS.LookupKey AND LKPS.LookupCat = 'Status'" _
                        & If(Len(Request.QueryString("Status")) > 0, " AND LKPS.LookupKey = " & SQLQuotes(HttpUtility.UrlDecode(Request.QueryString("Status")), DBType.DBStringN), getTypeCond(CInt(HttpUtility.UrlDecode(Request.QueryString("Type"))), "LKPS", False)) & ")" _
                & strJoin _
                & IIf(Len(strCond) > 0, " WHERE " & strCond, "")

        ' Save To Temp Table
        strKeys = GetKeysString("SELECT DISTINCT P.ProjectID" & strSQL, Nothing)

        ' Sort column and direction are pasted into the SQL, so only plain names and ASC/DESC pass
        Dim strSortBy As String = HttpUtility.UrlDecode(Request.QueryString("SortBy"))
        Dim strSortDir As String = HttpUtility.UrlDecode(Request.QueryString("SortDir"))
        ' Only word characters, dots, brackets, commas and spaces pass, so "Title, Client" is
        ' accepted; anything else, or no value, falls back to P.ProjectID.
        If strSortBy Is Nothing OrElse Not Regex.IsMatch(strSortBy, "^[\w\.\[\], ]+$") Then strSortBy = "P.ProjectID"
        ' A direction must be preceded by whitespace: " DESC" passes, while "DESC" alone fails and
        ' becomes empty, which sorts ascending.
        If strSortDir Is Nothing OrElse Not Regex.IsMatch(strSortDir, "^(\s+(ASC|DESC))?\s*$", RegexOptions.IgnoreCase) Then strSortDir = ""

        ' The role and security joins can repeat a project, and grouping on every selected column
        ' collapses those repeats. P.ProjectID is added as a tie-breaker with the same direction,
        ' so SortBy "Title" and SortDir " DESC" give "ORDER BY Title DESC, P.ProjectID DESC".
        strSQL = "SELECT P.ProjectID, Title, Remarks, Client, CRoleID, LKPT.Description AS PType, LKPS.Description AS PStatus" & strSQL _
                & " GROUP BY " & "P.ProjectID, Title, Remarks, Client, CRoleID, LKPT.Description, LKPS.Description" _
                & " ORDER BY " & strSortBy & strSortDir _
                & IIf(strSortBy = "P.ProjectID", "", ", P.ProjectID" & strSortDir)

        ' These are the repeater's own rows, bound at the end of this function.
        dt = New DataTable
        ExecSQLDR(strSQL, dt, 240, False, "")

        ' Pulling next event date and OD for events
        strSQL = "SELECT J.ProjectID, Event, EventStartDate, ISNULL(OD,0) AS OD, ISNULL(AT,0) AS AT" _
                & " FROM tblPJTProjectJobs J" _
                & " LEFT OUTER JOIN (" _
                & "SELECT DISTINCT Event, EventStartDate, ProjectID, Job FROM vwPJTEventRoles WHERE ContactID IN" _
                    & " (SELECT MIN(ContactID) FROM vwPJTEventRoles ER" _
                    & " WHERE EventStartDate IN (SELECT Min(EventStartDate) FROM vwPJTEventRoles WHERE ProjectID = ER.ProjectID AND Job = ER.Job" _
                        & strMainCond _
                    & " GROUP BY ProjectID, Job)" & strMainCond & " GROUP BY ProjectID, Job)" _
                & ") E ON E.ProjecTID = J.ProjectID AND E.Job = J.Job" _
                & " LEFT OUTER JOIN (SELECT COUNT(RoleID) AS OD, ProjectID, Job FROM vwPJTTaskRoles" _
                    & " WHERE OStatus <> 'X' AND OStatus <> 'C' AND TaskDueDate < GETDATE()" & strMainCond _
                    & " GROUP BY ProjectID, Job) ODC ON ODC.ProjectID = J.ProjectID AND ODC.Job = J.Job" _
                & " LEFT OUTER JOIN (SELECT COUNT(RoleID) AS AT, ProjectID, Job FROM vwPJTTaskRoles" _
                    & " WHERE OStatus <> 'X' AND OStatus <> 'C'" & strMainCond _
                    & " GROUP BY ProjectID, Job) ATC ON ATC.ProjectID = J.ProjectID AND ATC.Job = J.Job" _
                & " WHERE J.Job = '' AND J.ProjectID IN " & strKeys
        ' Per project and job, the next event is the earliest start date, and among those the
        ' lowest ContactID. OD counts open tasks past due and AT counts all open tasks, excluding
        ' X and C; both default to 0. The innermost subquery is tied to the row's project and job.
        dtETItem = New DataTable
        ' Each project gets one row here, because only the empty Job is selected, and it is later
        ' matched by ProjectID alone.
        ExecSQLDR(strSQL, dtETItem, 240, False, "")


        ' OD Items
        strSQL = "SELECT PD.ProjectID, PD.FieldName, FieldData FROM tblPJTProjectData PD" _
            & " INNER JOIN tblPJTProjectJobs PJ ON PD.ProjectID = PJ.ProjectID AND PD.Job = PJ.Job" _
            & " INNER JOIN tblPJTTypeFieldNames TFN ON TFN.FieldName = PD.FieldName" _
                & " AND PJ.Type = TFN.ProjectType" _
            & " WHERE PJ.Job = '' AND PD.ProjectID IN " & strKeys _
            & IIf(Len(Request.QueryString("PJType")) > 0, " AND ProjectType = " & SQLQuotes(HttpUtility.UrlDecode(Request.QueryString("PJType")), DBType.DBStringN), "") _
            & " ORDER BY PD.ProjectID, PD.FieldName"
        ' When PJType is given, values are limited to fields of that type, matching the header
        ' list built from the same parameter.
        dtODItem = New DataTable
        ExecSQLDR(strSQL, dtODItem, 240, False, "")


        ' Project Staffs
        strSQL = "SELECT ProjectID, DisplayName, RoleType FROM vwPJTProjectRoles" _
                & " INNER JOIN tblPJTLookup AS RT ON vwPJTProjectRoles.RoleTypeKey = RT.LookupKey AND RT.LookupCat = 'RTypeStaff'" _
                & " WHERE Job = '' AND LoginID IS NOT NULL AND ProjectID IN " & strKeys

        ' Only roles whose type is in lookup category RTypeStaff and that have a LoginID are
        ' listed.
        dtStaffs = New DataTable
        ExecSQLDR(strSQL, dtStaffs, 240, False, "")

        ' DataBind raises ItemDataBound for the header and each row, so all four tables must
        ' already be filled.
        rptProjects.DataSource = dt
        rptProjects.DataBind()

        Return strErrMsg
    End Function
    ''' <summary>
    ''' Returns the first column of the query's rows as a quoted, comma-separated list in
    ''' parentheses, ready for an IN clause; with no rows, DefaultKey is quoted instead.
    ''' </summary>
    Function GetKeysString(ByVal strSQL As String, Optional ByVal DefaultKey As Object = Nothing) As String
        Dim strKeys As String = ""
        Dim dt As New DataTable, dr As DataRow

        ' ExecSQLDR's result is treated as a row count; only a positive count builds the list from
        ' rows.
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            For Each dr In dt.Rows
                ' The numeric test comes before the date test, so a value that passes both is
                ' quoted as a string.
                If IsNumeric(dr.Item(0)) Then
                    strKeys &= ", " & SQLQuotes(dr.Item(0), DBType.DBStringN)
                ElseIf IsDate(dr.Item(0)) Then
                    strKeys &= ", " & SQLQuotes(dr.Item(0), DBType.DBDateTime)
                Else
                    strKeys &= ", " & SQLQuotes(NZStr(dr.Item(0), ""), DBType.DBStringN)
                End If
            Next
            ' Each value was prefixed with ", ", and Mid from 3 drops the first prefix, so ", A,
            ' B" becomes "A, B".
            If Len(strKeys) > 2 Then
                strKeys = Mid(strKeys, 3)
            Else
                ' An empty-string key keeps the IN list from being empty.
                strKeys = "N''"
            End If

        ElseIf IsNumeric(DefaultKey) Then
            strKeys &= SQLQuotes(DefaultKey, DBType.DBNumeric)
        ElseIf IsDate(DefaultKey) Then
            strKeys &= SQLQuotes(DefaultKey, DBType.DBDateTime)
        Else
            strKeys &= SQLQuotes(DefaultKey, DBType.DBStringN)
        End If
        ' Parentheses are added in every case, giving a form such as "(A, B)".
        strKeys = "(" & strKeys & ")"


        Return strKeys
    End Function

    Private Sub rptProjects_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptProjects.ItemDataBound
        Select Case e.Item.ItemType
            ' The header binds a nested repeater to dtODHeader, so its columns follow the same
            ' order as the cells each row builds below.
            Case ListItemType.Header
                Dim rptODHeader = CType(e.Item.FindControl("rptODHeader"), Repeater)

                rptODHeader.DataSource = dtODHeader
                rptODHeader.DataBind()

            Case ListItemType.AlternatingItem, ListItemType.Item
                Dim litODT = CType(e.Item.FindControl("litODT"), Literal)
                Dim litAT = CType(e.Item.FindControl("litAT"), Literal)
                Dim litEvent = CType(e.Item.FindControl("litEvent"), Literal)
                Dim litEventDate = CType(e.Item.FindControl("litEventDate"), Literal)
                Dim dr As DataRow(), litOD = CType(e.Item.FindControl("litOD"), Literal)

                ' Getting next event, task data
                dr = dtETItem.Select("ProjectID = " & SQLQuotes(NZStr(e.Item.DataItem("ProjectID"), ""), DBType.DBString))
                ' With no matching event row, the count and event literals keep their markup
                ' values.
                If dr.Length > 0 Then
                    With dr(0)
                        litODT.Text = NZInt(.Item("OD"), 0)
                        litAT.Text = "/" & NZInt(.Item("AT"), 0)
                        ' Without an event date the event shows "(nil)" and the date literal is
                        ' left untouched.
                        If IsDate(.Item("EventStartDate")) Then
                            ' The mso-data-placement style keeps the line break inside the same
                            ' cell when Excel reads the HTML.
                            litEventDate.Text = "<br style=""mso-data-placement:same-cell;"">" & Format(.Item("EventStartDate"), "d MMM yyyy")
                            litEvent.Text = HttpUtility.HtmlEncode(NZStr(.Item("Event"), ""))
                        Else
                            litEvent.Text = "(nil)"
                        End If
                    End With
                End If

                ' Getting OD items
                For lp As Integer = 0 To dtODHeader.Rows.Count - 1
                    Dim strAlign = "", strText As String = ""
                    ' Every header field yields exactly one cell, filled with &nbsp; when the
                    ' project has no value, so columns never shift.
                    With dtODHeader.Rows(lp)
                        ' Only the first matching value is used if a project has more than one row
                        ' for a field.
                        dr = dtODItem.Select("ProjectID = " & SQLQuotes(e.Item.DataItem("ProjectID"), DBType.DBString) _
                                                    & " AND FieldName = " & SQLQuotes(.Item("FieldName"), DBType.DBString))

                        If dr.Length > 0 Then
                            ' Date, number and currency fields are right-aligned; a value that
                            ' fails its type check shows &nbsp;, so a bad entry leaves the cell
                            ' blank rather than shifting the row.
                            Select Case NZInt(.Item("FieldType"), 0)
                                Case iProject.FieldType.FTDate 'Date
                                    strAlign = "right"
                                    If IsDate(dr(0).Item("FieldData")) Then
                                        strText = Format(CDate(dr(0).Item("FieldData")), "d MMM yyyy")
                                    Else
                                        strText = "&nbsp;"
                                    End If

                                Case iProject.FieldType.FTNumber 'Number
                                    strAlign = "right"
                                    If IsNumeric(dr(0).Item("FieldData")) Then
                                        strText = dr(0).Item("FieldData")
                                    Else
                                        strText = "&nbsp;"
                                    End If

                                Case iProject.FieldType.FTCurrency 'Currency
                                    strAlign = "right"
                                    If IsNumeric(dr(0).Item("FieldData")) Then
                                        ' Currency is shown with two decimals and thousands
                                        ' separators, so 1234.5 becomes $1,234.50.
                                        strText = Format(NZDec(dr(0).Item("FieldData"), 0), "$#,##0.00")
                                    Else
                                        strText = "&nbsp;"
                                    End If

                                Case Else
                                    strAlign = ""
                                    ' Other field types are HTML-encoded text, with &nbsp; for a
                                    ' null value.
                                    strText = If(IsDBNull(dr(0).Item("FieldData")), "&nbsp;", HttpUtility.HtmlEncode(CStr(dr(0).Item("FieldData"))))
                            End Select

                        Else
                            strAlign = ""
                            strText = "&nbsp;"
                        End If
                    End With
                    ' The align attribute is written only when a type set one, and cells are
                    ' appended in header order.
                    litOD.Text &= "<td" & IIf(Len(strAlign) > 0, " align=""" & strAlign & """", "") & ">" & strText & "</td>"

                Next

                ' Getting Staffs
                Dim litStaffs = CType(e.Item.FindControl("litStaffs"), Literal)
                Dim strStaffs As String = ""
                ' Staff rows come back in the order the DataTable holds them, and names that are
                ' empty are skipped.
                dr = dtStaffs.Select("ProjectID = " & SQLQuotes(e.Item.DataItem("ProjectID"), DBType.DBString))
                For lp2 As Integer = 0 To dr.Length - 1
                    If Len(NZStr(dr(lp2).Item("DisplayName"), "")) > 0 Then
                        strStaffs &= "<br style=""mso-data-placement:same-cell;"">" _
                            & " " & NZStr(dr(lp2).Item("DisplayName"), "") _
                            & " (" & NZStr(dr(lp2).Item("RoleType"), "") & ")"
                    End If
                Next
                ' Each entry starts with the 42-character line-break tag; Mid from 43 removes the
                ' first one so the list begins on the cell's first line. With no staff the cell
                ' gets &nbsp;.
                litStaffs.Text = IIf(Len(strStaffs) > 42, Mid(strStaffs, 43), "&nbsp;")

        End Select
    End Sub
End Class
