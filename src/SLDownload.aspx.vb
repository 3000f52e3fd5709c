' Serves the sales listing as an Excel download. On the first request Page_Load sets the response
' headers, LoadSL runs the queries and binds rptProjects, and the rendered repeater is written as
' the whole response. LoadSL fills four page-level tables that rptProjects_ItemDataBound reads
' while each item binds, so the tables must be loaded before DataBind is called. Filters come from
' the query string (PJType, PJTypeF, Status, Type, SortBy, SortDir). GetKeysString turns the
' matched project IDs into one IN list that all the detail queries share.
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class SLDownload
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Field names and types for the extra data columns, in name order; it drives both the header
    ''' repeater and the per-row cells, so the two stay aligned.
    ''' </summary>
    Protected dtODHeader As DataTable
    ''' <summary>
    ''' Field values for the base jobs (Job = '') of the listed projects, one row per project and
    ''' field; each cell looks up its value here with Select.
    ''' </summary>
    Protected dtODItem As DataTable
    ''' <summary>
    ''' Per-project event and task counts: OD counts open overdue tasks and AT counts all open
    ''' tasks, both 0 when there are none.
    ''' </summary>
    Protected dtETItem As DataTable
    ''' <summary>
    ''' The current login's role types on the listed projects; only the first match per project is
    ''' shown.
    ''' </summary>
    Protected dtMyRoles As DataTable

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        '
        '  CODEGEN: This call is required by the ASP.NET Web Form Designer.
        '
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not IsPostBack Then
            'Get SL Listing
            With Web.HttpContext.Current
                ' Drops anything already buffered so the file holds only the listing; with
                ' buffering on, output is held back until Response.End.
                .Response.Clear()
                .Response.Buffer = True
                .Response.ContentEncoding = System.Text.Encoding.UTF8
                .Response.Charset = ""
                ' The filename takes the URL-decoded Status, or Pending when Status is empty, plus
                ' today's date as yyyyMMdd.
                .Response.AddHeader("Content-Disposition",
                                    "attachment; filename=SalesListing_" &
                                    IIf(Request.QueryString("Status") = "", "Pending", System.Web.HttpUtility.UrlDecode(Request.QueryString("Status"))) &
                                    "_" & Format(Now(), "yyyyMMdd") & ".xls")
                .Response.ContentType = "application/vnd.ms-excel"
            End With

            ' This must run before rendering: it fills the tables and binds rptProjects, whose
            ' ItemDataBound handler reads those tables.
            LoadSL()

            Dim stringWrite As New StringWriter()
            Dim htmlWrite As New HtmlTextWriter(stringWrite)
            ' Only the repeater is rendered, not the whole page, so the download carries just the
            ' listing markup.
            Me.rptProjects.RenderControl(htmlWrite)

            ' The length is the UTF-8 byte count rather than the character count, so text with
            ' multi-byte characters is not cut short.
            Web.HttpContext.Current.Response.AddHeader("Content-Length", System.Text.Encoding.UTF8.GetByteCount(stringWrite.ToString))
            Web.HttpContext.Current.Response.Write(stringWrite.ToString)
            ' Ending the request here keeps the page's normal rendering from being appended after
            ' the listing.
            Web.HttpContext.Current.Response.End()
        End If
    End Sub

    ''' <summary>
    ''' Runs the header query, a key query, the listing query and three detail queries, all
    ''' restricted to the same project IDs, and then binds the listing.
    ''' </summary>
    Private Sub LoadSL()
        Dim strSQL, strCond As String

        '   Setup SQL
        strSQL = "SELECT FN.FieldName, FN.FieldType FROM tblPJTFieldNames FN" &
            IIf(Len(Request.QueryString("PJType")) > 0, " INNER JOIN tblPJTTypeFieldNames TFN ON TFN.FieldName = FN.FieldName WHERE ProjectType = " & SQLQuotes(System.Web.HttpUtility.UrlDecode(Request.QueryString("PJType")), DBType.DBStringN), "") &
            " ORDER BY FN.FieldName"
        ' When PJType is given, only the fields linked to that project type come back; otherwise
        ' every field name is returned.
        dtODHeader = New DataTable()
        ExecSQLDR(strSQL, dtODHeader, 240, False, "")

        ' Mid from position 6 strips the leading " AND " (five characters), so strCond starts at
        ' "Type = ..."; with no PJType it stays empty and no WHERE clause is added.
        strCond = Mid(IIf(Len(Request.QueryString("PJType")) > 0, " AND Type = " & SQLQuotes(System.Web.HttpUtility.UrlDecode(Request.QueryString("PJType")), DBType.DBStringN), ""), 6)
        ' This FROM clause is built once and reused for both the key query and the listing. Type
        ' is read only when no Status is given.
        strSQL = " FROM (tblPJTProjects P INNER JOIN tblPJTProjectJobs J ON P.ProjectID = J.ProjectID AND J.Job = '' INNER JOIN tblPJTLookup LKPT ON J.Type = LKPT.LookupKey AND LKPT.LookupCat = N'ProjectType'" &
            IIf(Len(Request.QueryString("PJTypeF")) > 0, " AND LKPT.Description LIKE " & SQLQuotes(System.Web.HttpUtility.UrlDecode(Request.QueryString("PJTypeF")) & "%", DBType.DBStringN), "") &
            " INNER JOIN tblPJTLookup LKPS ON P.Status = LKPS.LookupKey AND LKPS.LookupCat = 'Status'" & If(Len(Request.QueryString("Status")) > 0, " AND Status = " & SQLQuotes(System.Web.HttpUtility.UrlDecode(Request.QueryString("Status")), DBType.DBStringN), getTypeCond(CType(CInt(System.Web.HttpUtility.UrlDecode(Request.QueryString("Type"))), FunnelType), "LKPS", False)) &
            " LEFT OUTER JOIN tblPJTLookup L ON P.EstSaleConfidence = L.LookupKey AND L.LookupCat = 'Confidence')" &
            " INNER JOIN tblPJTProjectRoles R ON P.ProjectID = R.ProjectID AND R.Job = J.Job AND RoleType LIKE N'SalesP%' AND " & iContact.iContact.GetRolecipientString2("RoleID", -1) &
            IIf(Len(strCond) > 0, " WHERE " & strCond, "")

        '   Get Projects
        Dim strKeysT As String = GetKeysString("SELECT DISTINCT P.ProjectID" & strSQL)
        Dim strSortBy As String = System.Web.HttpUtility.UrlDecode(Request.QueryString("SortBy"))
        Dim strSortDir As String = System.Web.HttpUtility.UrlDecode(Request.QueryString("SortDir"))
        ' Only a bare identifier or alias.identifier is accepted, such as LKPS.Description.
        ' Anything else, including empty or missing input, falls back to P.ProjectID.
        If Not System.Text.RegularExpressions.Regex.IsMatch(strSortBy & "", "^[A-Za-z_][A-Za-z0-9_]*(\.[A-Za-z_][A-Za-z0-9_]*)?\z") Then strSortBy = "P.ProjectID"
        ' Only whitespace with an optional ASC or DESC passes; an empty value is kept, and
        ' anything else is cleared.
        If Not System.Text.RegularExpressions.Regex.IsMatch(strSortDir & "", "^\s*(ASC|DESC)?\s*\z", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then strSortDir = ""
        ' The roles join can match several SalesP rows per project, so GROUP BY on every selected
        ' column collapses them to one row. When the sort column is not ProjectID, P.ProjectID is
        ' appended in the same direction as a tie-breaker.
        strSQL = "SELECT P.ProjectID, Title, Remarks, Client, CRoleID, EstValue, DragOnSales, EstSaleClosure, L.Description AS EstSalesConfidence, Source, LKPT.Description AS PType, LKPS.Description AS PStatus" & strSQL &
            " GROUP BY P.ProjectID, Title, Remarks, Client, CRoleID, EstValue, DragOnSales, EstSaleClosure, L.Description, Source, LKPT.Description, LKPS.Description" &
            " ORDER BY " & strSortBy & strSortDir &
            IIf(strSortBy = "P.ProjectID", "", ", P.ProjectID" & strSortDir)
        Dim dtProjects As New DataTable()
        ExecSQLDR(strSQL, dtProjects, 240, False, "")

        '   Get ETs
        strSQL = "SELECT J.ProjectID, Event, EventStartDate, ISNULL(OD,0) AS OD, ISNULL(AT,0) AS AT" &
            " FROM tblPJTProjectJobs J LEFT OUTER JOIN (SELECT DISTINCT Event, EventStartDate, ProjectID, Job FROM vwPJTEventRoles WHERE ContactID IN (SELECT MIN(ContactID) FROM vwPJTEventRoles ER WHERE EventStartDate IN (SELECT Min(EventStartDate) FROM vwPJTEventRoles WHERE ProjectID = ER.ProjectID AND Job = ER.Job AND " & iContact.iContact.GetRolecipientString2("RoleID", -1) & " GROUP BY ProjectID, Job) AND " & iContact.iContact.GetRolecipientString2("RoleID", -1) & " GROUP BY ProjectID, Job)) E ON E.ProjecTID = J.ProjectID AND E.Job = J.Job" &
            " LEFT OUTER JOIN (SELECT COUNT(RoleID) AS OD, ProjectID, Job FROM vwPJTTaskRoles WHERE OStatus <> 'X' AND OStatus <> 'C' AND TaskDueDate < GETDATE() AND " & iContact.iContact.GetRolecipientString2("RoleID", -1) & " GROUP BY ProjectID, Job) ODC ON ODC.ProjectID = J.ProjectID AND ODC.Job = J.Job" &
            " LEFT OUTER JOIN (SELECT COUNT(RoleID) AS AT, ProjectID, Job FROM vwPJTTaskRoles WHERE OStatus <> 'X' AND OStatus <> 'C' AND " & iContact.iContact.GetRolecipientString2("RoleID", -1) & " GROUP BY ProjectID, Job) ATC ON ATC.ProjectID = J.ProjectID AND ATC.Job = J.Job" &
            " WHERE J.Job = '' AND J.ProjectID IN " & strKeysT
        ' Each row is a project's base job. E draws on the earliest event dates under the role
        ' filter and may yield more than one row per project; the item handler uses only the
        ' first. ODC and ATC count open tasks (status not X or C), and ODC counts only those past
        ' due.
        dtETItem = New DataTable()
        ExecSQLDR(strSQL, dtETItem, 240, False, "")

        '   Get OD Item Data
        strSQL = "SELECT PD.ProjectID, PD.FieldName, FieldData FROM tblPJTProjectData PD INNER JOIN tblPJTProjectJobs PJ ON PD.ProjectID = PJ.ProjectID AND PD.Job = PJ.Job" &
            " INNER JOIN tblPJTTypeFieldNames TFN ON PD.FieldName = TFN.FieldName AND PJ.Type = TFN.ProjectType" &
            " WHERE PJ.Job = '' AND PD.ProjectID IN " & strKeysT & IIf(Len(Request.QueryString("PJType")) > 0, " AND ProjectType = " & SQLQuotes(System.Web.HttpUtility.UrlDecode(Request.QueryString("PJType")), DBType.DBStringN), "") &
            " ORDER BY PD.ProjectID, PD.FieldName"
        ' Values are limited to fields linked to the job's own type, and to PJType when given. The
        ' ordering groups them by project, then by field.
        dtODItem = New DataTable()
        ExecSQLDR(strSQL, dtODItem, 240, False, "")

        '   Get User Role
        strSQL = "SELECT ProjectID, RoleType FROM vwPJTProjectRoles WHERE Job = '' AND LoginID=" & IGWebAppSecure.Main.GetCurrentLoginID() & " AND ProjectID IN " & strKeysT
        ' Only rows for the logged-in user's LoginID are returned.
        dtMyRoles = New DataTable()
        ExecSQLDR(strSQL, dtMyRoles, 240, False, "")

        'Bind Data
        rptProjects.DataSource = dtProjects
        ' Binding raises rptProjects_ItemDataBound for the header and for each row, and that
        ' handler reads the tables filled above.
        rptProjects.DataBind()
    End Sub

    ''' <summary>
    ''' Builds a parenthesised IN list from the first column of each row, quoting each value as a
    ''' date or string (numbers too), joined by ", ". When the query gives no rows, only DefaultKey is
    ''' quoted into the list.
    ''' </summary>
    Public Function GetKeysString(ByVal strSQL As String, Optional DefaultKey As Object = Nothing) As String
        Dim strKeys As String = ""
        Dim dtKItem As New DataTable
        Dim drKItem As DataRow

        ' When the query returns rows they are listed; otherwise DefaultKey alone fills the list.
        If ExecSQLDR(strSQL, dtKItem, 240, False, "") > 0 Then
            For Each drKItem In dtKItem.Rows()
                If IsNumeric(drKItem(0)) Then
                    strKeys &= ", " & SQLQuotes(drKItem(0), DBType.DBStringN)
                ElseIf IsDate(drKItem(0)) Then
                    strKeys &= ", " & SQLQuotes(drKItem(0), DBType.DBDateTime)
                Else
                    strKeys &= ", " & SQLQuotes(NZStr(drKItem(0), ""), DBType.DBStringN)
                End If
            Next
            ' Two keys give ", k1, k2", and Mid from 3 drops the leading comma and space. If
            ' nothing was appended, N'' keeps the list non-empty.
            If Len(strKeys) > 2 Then
                strKeys = Mid(strKeys, 3)
            Else
                strKeys = "N''"
            End If
        Else
            If IsNumeric(DefaultKey) Then
                ' Only in this fallback is a numeric key quoted with DBNumeric rather than
                ' DBStringN.
                strKeys &= SQLQuotes(DefaultKey, DBType.DBNumeric)
            ElseIf IsDate(DefaultKey) Then
                strKeys &= SQLQuotes(DefaultKey, DBType.DBDateTime)
            Else
                strKeys &= SQLQuotes(DefaultKey, DBType.DBStringN)
            End If
        End If
        strKeys = "(" & strKeys & ")"

        Return strKeys
    End Function

    ''' <summary>
    ''' Runs once per repeater item during the DataBind in LoadSL. The header item binds a nested
    ''' repeater of field names, and each data item fills its literals from the page tables by
    ''' ProjectID.
    ''' </summary>
    Private Sub rptProjects_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptProjects.ItemDataBound
        Select Case e.Item.ItemType
            Case ListItemType.Header
                Dim rptODHeader As Repeater = CType(e.Item.FindControl("rptODHeader"), Repeater)
                rptODHeader.DataSource = dtODHeader
                rptODHeader.DataBind()
            Case ListItemType.AlternatingItem, ListItemType.Item
                Dim litODT As Literal = CType(e.Item.FindControl("litODT"), Literal)
                Dim litAT As Literal = CType(e.Item.FindControl("litAT"), Literal)
                Dim litEvent As Literal = CType(e.Item.FindControl("litEvent"), Literal)
                Dim litEventDate As Literal = CType(e.Item.FindControl("litEventDate"), Literal)
                Dim litOD As Literal = CType(e.Item.FindControl("litOD"), Literal)
                ' Select filters in memory, and only the first matching row is used.
                Dim drcETItem() As DataRow = dtETItem.Select("ProjectID = " & SQLQuotes(NZStr(e.Item.DataItem("ProjectID"), ""), DBType.DBString))
                Dim intR As Integer

                '   Peeps
                If drcETItem.Length > 0 Then
                    ' Without an event/task row for the project, these literals keep their markup
                    ' defaults.
                    With drcETItem(0)
                        litODT.Text = CStr(NZInt(.Item("OD"), 0))
                        litAT.Text = "/" & CStr(NZInt(.Item("AT"), 0))
                        If IsDate(.Item("EventStartDate")) Then
                            ' The mso-data-placement style keeps this line break inside one Excel
                            ' cell, so the date sits under the event name.
                            litEventDate.Text = "<br style=""mso-data-placement:same-cell;"">" & Format(.Item("EventStartDate"), "d MMM yyyy")
                            litEvent.Text = System.Web.HttpUtility.HtmlEncode(NZStr(.Item("Event"), ""))
                        Else
                            ' A row with no event date shows "(nil)" and leaves the date literal
                            ' untouched.
                            litEvent.Text = "(nil)"
                        End If
                    End With
                End If

                '   Other Items
                For intR = 0 To dtODHeader.Rows.Count - 1
                    ' Emits one cell per header field, in the same order as rptODHeader, so
                    ' columns line up; a field with no value still emits an &nbsp; cell.
                    With dtODHeader.Rows(intR)
                        Dim strAlign, strData As String
                        Dim drcODItem() As DataRow = dtODItem.Select("ProjectID = " & SQLQuotes(e.Item.DataItem("ProjectID"), DBType.DBString) & " AND FieldName = " & SQLQuotes(.Item("FieldName"), DBType.DBString))
                        If drcODItem.Length > 0 Then
                            ' FieldType chooses the format and alignment, and NZInt turns a null
                            ' type into 0. A type matching none of the listed cases is
                            ' HTML-encoded as text.
                            Select Case NZInt(.Item("FieldType"), 0)
                                Case iProject.FieldType.FTDate  '   Date
                                    strAlign = "right"
                                    If IsDate(drcODItem(0)("FieldData")) Then
                                        ' A value that is not a valid date becomes a blank cell
                                        ' instead of failing.
                                        strData = Format(CDate(drcODItem(0)("FieldData")), "d MMM yyyy")
                                    Else
                                        strData = "&nbsp;"
                                    End If
                                Case iProject.FieldType.FTNumber  '   #
                                    strAlign = "right"
                                    If IsNumeric(drcODItem(0)("FieldData")) Then
                                        strData = CStr(drcODItem(0)("FieldData"))
                                    Else
                                        strData = "&nbsp;"
                                    End If
                                Case iProject.FieldType.FTCurrency  '   $
                                    strAlign = "right"
                                    If IsNumeric(drcODItem(0)("FieldData")) Then
                                        ' For example, 1234.5 becomes $1,234.50.
                                        strData = Format(NZDec(drcODItem(0)("FieldData"), 0D), "$#,##0.00")
                                    Else
                                        strData = "&nbsp;"
                                    End If
                                Case Else   '   Others
                                    strAlign = ""
                                    If IsDBNull(drcODItem(0)("FieldData")) OrElse drcODItem(0)("FieldData") Is Nothing Then
                                        strData = "&nbsp;"
                                    Else
                                        ' Free text is HTML-encoded, so markup characters in the
                                        ' data cannot break the table.
                                        strData = System.Web.HttpUtility.HtmlEncode(NZStr(drcODItem(0)("FieldData"), ""))
                                    End If
                            End Select
                        Else
                            strAlign = ""
                            strData = "&nbsp;"
                        End If

                        With litOD
                            ' The literal is appended to with &=, so cells for every field build
                            ' up in it in header order.
                            .Text &= "<td" & IIf(Len(strAlign) > 0, " align=" & Chr(34) & strAlign & Chr(34), "") & ">" & strData & "</td>"
                        End With
                    End With
                Next

                '   My Role
                Dim litMyRole As Literal = CType(e.Item.FindControl("litMyRole"), Literal)
                ' Only the first role row for the project is shown, and a blank role shows as
                ' &nbsp;.
                Dim drcMyRoles() As DataRow = dtMyRoles.Select("ProjectID = " & SQLQuotes(e.Item.DataItem("ProjectID"), DBType.DBString))
                If drcMyRoles.Length > 0 Then
                    Dim strMyRole As String = NZStr(drcMyRoles(0)("RoleType"), "")
                    litMyRole.Text = IIf(Len(strMyRole) > 0, System.Web.HttpUtility.HtmlEncode(strMyRole), "&nbsp;")
                Else
                    litMyRole.Text = "&nbsp;"
                End If
        End Select
    End Sub
End Class
