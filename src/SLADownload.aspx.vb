' Streams an Excel-readable HTML table of sales projects as a file download on the first,
' non-postback request. Page_Load sets the download headers, then LoadSLA builds SQL from
' query-string filters, fills four page-level tables and binds the rptProjects repeater to the
' main project listing. Binding fires rptProjects_ItemDataBound, which reads those shared tables
' to build the header columns and each row's event, task, custom-field and sales-person cells. The
' four tables must be filled before binding. GetKeysString turns the matched project IDs into an
' IN list so the detail queries cover the same projects as the listing.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlTypes
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Telerik.Web.UI
Imports System.Math
Imports System.Web
Imports System.Text.RegularExpressions
Imports iContact
Imports IGWebAppSecure

Public Class SLADownload
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Custom field names and types, ordered by FieldName; it supplies both the header columns and
    ''' the per-row cell order, so the two stay aligned.
    ''' </summary>
    Protected dtODHeader As DataTable
    ''' <summary>
    ''' Custom field values for the listed projects, one row per ProjectID and FieldName, read per
    ''' cell in rptProjects_ItemDataBound.
    ''' </summary>
    Protected dtODItem As DataTable
    ''' <summary>
    ''' Sales-person roles for the listed projects, joined into one cell per row.
    ''' </summary>
    Protected dtSalesPersons As DataTable
    ''' <summary>
    ''' Earliest-event and task-count rows per project; only the first match per ProjectID is used.
    ''' </summary>
    Protected dtETItem As DataTable

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' Clear drops any markup already buffered, so the response holds only the rendered
            ' repeater written below.
            Web.HttpContext.Current.Response.Clear()
            Web.HttpContext.Current.Response.Buffer = True
            Web.HttpContext.Current.Response.ContentEncoding = System.Text.Encoding.UTF8
            Web.HttpContext.Current.Response.Charset = ""
            ' The file name carries the decoded Status filter, or "Pending" when Status is empty,
            ' followed by today's date as yyyyMMdd.
            Web.HttpContext.Current.Response.AddHeader("Content-Disposition", "attachment; filename=" & "SalesListing(Admin)_" & IIf(Request.QueryString("Status") = "", "Pending", Web.HttpUtility.UrlDecode(Request.QueryString("Status"))) & "_" & Format(Now(), "yyyyMMdd") & ".xls")
            Web.HttpContext.Current.Response.ContentType = "application/vnd.ms-excel"
            LoadSLA()

            Dim SWriter As New IO.StringWriter
            Dim HWriter As New System.Web.UI.HtmlTextWriter(SWriter)
            rptProjects.RenderControl(HWriter)
            ' The length is the UTF-8 byte count of the same string written next, which matches
            ' the ContentEncoding set above.
            Web.HttpContext.Current.Response.AddHeader("Content-Length", System.Text.Encoding.UTF8.GetByteCount(SWriter.ToString).ToString())
            Web.HttpContext.Current.Response.Write(SWriter.ToString)
            ' Response.End stops page processing, so the page's own markup is not appended to the
            ' spreadsheet.
            Web.HttpContext.Current.Response.End()
        End If
    End Sub

    ''' <summary>
    ''' Builds and runs five queries in order: header fields, the filtered project list, events and
    ''' tasks, field data, and sales persons. It then binds the repeater. The last three queries
    ''' reuse KeysString, so they run only after the project IDs are known.
    ''' </summary>
    Private Sub LoadSLA()
        Dim SQL As String = "SELECT FN.FieldName, FN.FieldType FROM tblPJTFieldNames FN" & _
                            IIf(Len(Request.QueryString("PJType")) > 0, " INNER JOIN tblPJTTypeFieldNames TFN ON FN.FieldName = TFN.FieldName WHERE ProjectType = " & SQLQuotes(Web.HttpUtility.UrlDecode(Request.QueryString("PJType")), DBType.DBStringN), "") & _
                            " ORDER BY FN.FieldName"


        dtODHeader = New DataTable
        ' With a PJType filter, only fields linked to that project type are listed; otherwise
        ' every field name is listed.
        ExecSQLDR(SQL, dtODHeader, 240, False, "")

        Dim CondFilter As String = "" 'Will be used by query for Event, Survey & Task
        Dim RoleRecipient As String = ""
        Dim RoleJoins As String = ""
        ' A positive LID restricts the listing to projects where that login holds a SalesP role.
        ' CondFilter applies the same restriction later to the event and task subqueries.
        If NZInt(Request.QueryString("LID"), 0) > 0 Then
            CondFilter = " AND " & GenerateRolecipientString2(NZInt(Request.QueryString("LID"), 0), "RoleID", -1, Nothing)
            RoleJoins = " INNER JOIN tblPJTProjectRoles R ON P.ProjectID = R.ProjectID AND R.Job = J.Job AND R.RoleType LIKE N'SalesP%'" & CondFilter
        End If
        ' When LID differs from the current login, a project is kept only if the current login has
        ' permission 4 on module Sales, or holds a SalesP role itself. RoleRecipient enforces this
        ' through the two outer joins.
        If NZInt(Request.QueryString("LID"), 0) <> Main.GetCurrentLoginID() Then
            RoleJoins &= " LEFT OUTER JOIN tblPJTProjectSecurity S ON P.ProjectID = S.ProjectID AND ModName = " & SQLQuotes("Sales", DBType.DBStringN) & " AND Permission = 4 AND " & Main.GenerateRecipientQueryStringForLoginID(Main.GetCurrentLoginID(), "Target") & _
                     " LEFT OUTER JOIN tblPJTProjectRoles MyRole ON P.ProjectID = MyRole.ProjectID AND MyRole.Job = J.Job AND MyRole.RoleType LIKE N'SalesP%' AND " & GetRolecipientString2("MyRole.RoleID", -1)
            RoleRecipient = " AND (S.ProjectID IS NOT NULL OR MyRole.ProjectID IS NOT NULL)"
        End If

        ' Each piece begins with " AND ", so starting at character 6 drops the first five
        ' characters. For example, " AND Type = N'X'" becomes "Type = N'X'".
        Dim ProjectCond As String = Mid(IIf(Len(Request.QueryString("PJType")) > 0, " AND Type = " & SQLQuotes(Web.HttpUtility.UrlDecode(Request.QueryString("PJType")), DBType.DBStringN), "") & RoleRecipient, 6)

        ' The status join filters by the explicit Status when one is given; otherwise it uses
        ' getTypeCond with the Type parameter. If() evaluates only the chosen branch, so Type is
        ' converted only when Status is empty.
        SQL = " FROM (tblPJTProjects P INNER JOIN tblPJTProjectJobs J ON P.ProjectID = J.ProjectID AND J.Job = '' INNER JOIN tblPJTLookup LKPT ON J.Type = LKPT.LookupKey AND LKPT.LookupCat = N'ProjectType'" & _
        IIf(Len(Request.QueryString("PJTypeF")) > 0, " AND LKPT.Description LIKE " & SQLQuotes(Web.HttpUtility.UrlDecode(Request.QueryString("PJTypeF")) & "%", DBType.DBStringN), "") & _
        " INNER JOIN tblPJTLookup LKPS ON P.Status = LKPS.LookupKey AND LKPS.LookupCat = 'Status'" & _
        If(Len(Request.QueryString("Status")) > 0, " AND Status = " & SQLQuotes(Web.HttpUtility.UrlDecode(Request.QueryString("Status")), DBType.DBStringN), getTypeCond(CType(CInt(Web.HttpUtility.UrlDecode(Request.QueryString("Type"))), FunnelType), "LKPS", False)) & _
        " LEFT OUTER JOIN tblPJTLookup L ON P.EstSaleConfidence = L.LookupKey AND L.LookupCat = 'Confidence')" & _
        RoleJoins & IIf(Len(ProjectCond) > 0, " WHERE " & ProjectCond, "")

        ' Collects the distinct matching project IDs once, for the IN clauses of the three detail
        ' queries.
        Dim KeysString As String = GetKeysString("SELECT DISTINCT P.ProjectID" & SQL, Nothing)

        Dim SortBy As String = NZStr(Web.HttpUtility.UrlDecode(Request.QueryString("SortBy")), "")
        ' SortBy goes straight into ORDER BY, so it must be a comma-separated list of dotted
        ' identifiers, each optionally followed by ASC or DESC. Anything else falls back to
        ' P.ProjectID.
        If Not Regex.IsMatch(SortBy, "^\s*[\w\.]+(\s+(ASC|DESC))?(\s*,\s*[\w\.]+(\s+(ASC|DESC))?)*\s*$", RegexOptions.IgnoreCase) Then SortBy = "P.ProjectID"
        Dim SortDir As String = NZStr(Web.HttpUtility.UrlDecode(Request.QueryString("SortDir")), "")
        ' SortDir may only be blank, ASC or DESC, with optional leading spaces; anything else is
        ' cleared.
        If Not Regex.IsMatch(SortDir, "^\s*(ASC|DESC)?$", RegexOptions.IgnoreCase) Then SortDir = ""

        ' GROUP BY collapses the duplicate rows that the role joins produce when a project matches
        ' several roles. The trailing P.ProjectID gives a stable tie-break when sorting by another
        ' column.
        SQL = "SELECT P.ProjectID, Title, Remarks, Client, CRoleID, EstValue, DragOnSales, EstSaleClosure, L.Description AS EstSalesConfidence, Source, LKPT.Description AS PType, LKPS.Description AS PStatus" & _
        SQL & _
        " GROUP BY P.ProjectID, Title, Remarks, Client, CRoleID, EstValue, DragOnSales, EstSaleClosure, L.Description, Source, LKPT.Description, LKPS.Description" &
        " ORDER BY " & SortBy & SortDir &
        IIf(SortBy = "P.ProjectID", "", ", P.ProjectID" & SortDir)

        Dim dt As DataTable = New DataTable
        ExecSQLDR(SQL, dt, 240, False, "")

        'Events, Tasks & Survey
        SQL = "SELECT J.ProjectID, Event, EventStartDate, ISNULL(OD,0) AS OD, ISNULL(AT,0) AS AT FROM tblPJTProjectJobs J" &
              " LEFT OUTER JOIN (SELECT DISTINCT Event, EventStartDate, ProjectID, Job FROM vwPJTEventRoles WHERE ContactID IN (SELECT MIN(ContactID) FROM vwPJTEventRoles ER WHERE EventStartDate IN (SELECT Min(EventStartDate) FROM vwPJTEventRoles WHERE ProjectID = ER.ProjectID AND Job = ER.Job" &
              CondFilter & " GROUP BY ProjectID, Job)" & CondFilter & " GROUP BY ProjectID, Job)) E ON E.ProjecTID = J.ProjectID AND E.Job = J.Job" &
              " LEFT OUTER JOIN (SELECT COUNT(RoleID) AS OD, ProjectID, Job FROM vwPJTTaskRoles WHERE OStatus <> 'X' AND OStatus <> 'C' AND TaskDueDate < GETDATE()" & CondFilter & " GROUP BY ProjectID, Job) ODC ON ODC.ProjectID = J.ProjectID AND ODC.Job = J.Job" &
              " LEFT OUTER JOIN (SELECT COUNT(RoleID) AS AT, ProjectID, Job FROM vwPJTTaskRoles WHERE OStatus <> 'X' AND OStatus <> 'C'" & CondFilter & " GROUP BY ProjectID, Job) ATC ON ATC.ProjectID = J.ProjectID AND ATC.Job = J.Job" &
              " WHERE J.Job = '' AND J.ProjectID IN " & KeysString

        ' The query above takes the earliest event per project and job; the innermost subquery is
        ' tied to the row's ProjectID and Job. OD counts open tasks past their due date, AT counts
        ' all tasks not in status X or C.
        dtETItem = New DataTable
        ExecSQLDR(SQL, dtETItem, 240, False, "")

        ' The join to tblPJTTypeFieldNames keeps only fields defined for each project's own type,
        ' and optionally for the PJType filter.
        SQL = "SELECT PD.ProjectID, PD.FieldName, FieldData FROM tblPJTProjectData PD INNER JOIN tblPJTProjectJobs PJ ON PD.ProjectID = PJ.ProjectID AND PD.Job = PJ.Job" & _
              " INNER JOIN tblPJTTypeFieldNames TFN ON TFN.FieldName = PD.FieldName AND PJ.Type = TFN.ProjectType" & _
              " WHERE PJ.Job = '' AND PD.ProjectID IN " & KeysString &
              IIf(Len(Request.QueryString("PJType")) > 0, " AND ProjectType = " & SQLQuotes(Web.HttpUtility.UrlDecode(Request.QueryString("PJType")), DBType.DBStringN), "") & " ORDER BY PD.ProjectID, PD.FieldName"

        dtODItem = New DataTable
        ExecSQLDR(SQL, dtODItem, 240, False, "")

        ' Only roles whose RoleTypeKey starts with SalesP are fetched; RoleType supplies the label
        ' shown in brackets.
        SQL = "SELECT ProjectID, DisplayName, RoleType FROM vwPJTProjectRoles WHERE Job = '' AND RoleTypeKey LIKE 'SalesP%' AND ProjectID IN " & KeysString

        dtSalesPersons = New DataTable
        ExecSQLDR(SQL, dtSalesPersons, 240, False, "")

        ' DataBind raises ItemDataBound for the header and for every row, and that handler reads
        ' all four tables filled above.
        rptProjects.DataSource = dt
        rptProjects.DataBind()
    End Sub

    ''' <summary>
    ''' Builds a SQL IN list from the first column, quoting each value as a date or string (numbers
    ''' too), e.g. "(N'12', N'DG-100')". When rows exist but yield nothing, it returns "(N'')".
    ''' </summary>
    Public Function GetKeysString(ByVal strSQL As String, Optional ByVal DefaultKey As Object = Nothing) As String
        ' The result is always wrapped in parentheses. With no rows, the list holds only
        ' DefaultKey, quoted as numeric, date or string by its value.
        GetKeysString = ""
        Dim dt As New DataTable
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            Dim dr As DataRow
            For Each dr In dt.Rows
                If IsNumeric(dr(0)) Then
                    GetKeysString &= ", " & SQLQuotes(dr(0), DBType.DBStringN)
                ElseIf IsDate(dr(0)) Then
                    GetKeysString &= ", " & SQLQuotes(dr(0), DBType.DBDateTime)
                Else
                    GetKeysString &= ", " & SQLQuotes(NZStr(dr(0), ""), DBType.DBStringN)
                End If
            Next
            If Len(GetKeysString) > 2 Then
                ' Mid from position 3 strips the leading ", " added before the first value.
                GetKeysString = Mid(GetKeysString, 3)
            Else
                GetKeysString = ("N''")
            End If
        Else
            If IsNumeric(DefaultKey) Then
                GetKeysString &= SQLQuotes(DefaultKey, DBType.DBNumeric)
            ElseIf IsDate(DefaultKey) Then
                GetKeysString &= SQLQuotes(DefaultKey, DBType.DBDateTime)
            Else
                GetKeysString &= SQLQuotes(DefaultKey, DBType.DBStringN)
            End If
        End If
        GetKeysString = "(" & GetKeysString & ")"
    End Function

    ''' <summary>
    ''' The header item binds the nested field-name repeater. Each data item looks up its project in
    ''' the shared tables by ProjectID and writes literal HTML into its cells.
    ''' </summary>
    Private Sub rptProjects_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptProjects.ItemDataBound
        Select Case e.Item.ItemType
            Case ListItemType.Header
                Dim rptODHeader As Repeater = CType(e.Item.FindControl("rptODHeader"), Repeater)
                rptODHeader.DataSource = dtODHeader
                rptODHeader.DataBind()
            Case ListItemType.Item, ListItemType.AlternatingItem
                Dim litODT As Literal = CType(e.Item.FindControl("litODT"), Literal)
                Dim litAT As Literal = CType(e.Item.FindControl("litAT"), Literal)
                Dim litEvent As Literal = CType(e.Item.FindControl("litEvent"), Literal)
                Dim litEventDate As Literal = CType(e.Item.FindControl("litEventDate"), Literal)
                Dim litOD As Literal = CType(e.Item.FindControl("litOD"), Literal)

                ' Only the first matching event row is used.
                Dim drOArr As DataRow() = dtETItem.Select("ProjectID = " & SQLQuotes(NZStr(e.Item.DataItem("ProjectID"), ""), DBType.DBString))
                If drOArr.Length > 0 Then
                    With drOArr(0)
                        litODT.Text = NZInt(.Item("OD"), 0)
                        ' OD and AT go into adjacent literals, so 3 overdue of 7 open tasks shows
                        ' as "3/7".
                        litAT.Text = "/" & NZInt(.Item("AT"), 0)
                        If IsDate(.Item("EventStartDate")) Then
                            ' The mso-data-placement:same-cell break makes Excel keep the date on
                            ' a new line inside the event cell instead of starting a new cell.
                            litEventDate.Text = "<br style=""mso-data-placement:same-cell;"">" & Format(.Item("EventStartDate"), "d MMM yyyy")
                            litEvent.Text = HttpUtility.HtmlEncode(NZStr(.Item("Event"), ""))
                        Else
                            ' A project with no dated event shows "(nil)" and no date.
                            litEvent.Text = "(nil)"
                        End If
                    End With
                End If
                Dim drArr As DataRow(), sAlign, sValue As String
                ' Exactly one cell is emitted per header field, with &nbsp; when there is no data,
                ' so columns stay aligned with the header.
                For Each drODHead As DataRow In dtODHeader.Rows
                    ' Each header field is looked up separately for this project, giving one cell
                    ' per field in header order.
                    drArr = dtODItem.Select("ProjectID = " & SQLQuotes(e.Item.DataItem("ProjectID"), DBType.DBString) & " AND FieldName = " & SQLQuotes(drODHead("FieldName"), DBType.DBString))
                    If drArr.Length > 0 Then
                        Select Case NZInt(drODHead("FieldType"), 0)
                            Case iProject.FieldType.FTDate
                                sAlign = "right" ' Right for Date
                                If IsDate(drArr(0)("FieldData")) Then
                                    sValue = Format(CDate(drArr(0)("FieldData")), "d MMM yyyy")
                                Else
                                    sValue = "&nbsp;"
                                End If
                            Case iProject.FieldType.FTNumber
                                sAlign = "right" ' Right for Numeric
                                If IsNumeric(drArr(0)("FieldData")) Then
                                    sValue = drArr(0)("FieldData")
                                Else
                                    sValue = "&nbsp;"
                                End If
                            Case iProject.FieldType.FTCurrency
                                sAlign = "right" ' Right for Currency
                                If IsNumeric(drArr(0)("FieldData")) Then
                                    ' Currency is shown with two decimals and thousands
                                    ' separators; for example, 1234.5 becomes "$1,234.50".
                                    sValue = Format(NZDec(drArr(0)("FieldData"), 0D), "$#,##0.00")
                                Else
                                    sValue = "&nbsp;"
                                End If
                            Case Else
                                sAlign = ""
                                ' Other field types are HTML-encoded so stored text cannot break
                                ' the table markup.
                                sValue = If(IsDBNull(drArr(0)("FieldData")), "&nbsp;", HttpUtility.HtmlEncode(CStr(drArr(0)("FieldData"))))
                        End Select
                    Else
                        sAlign = ""
                        sValue = "&nbsp;"
                    End If
                    ' litOD belongs to this item, so the cells accumulate across the loop for this
                    ' row only.
                    litOD.Text &= "<td" & IIf(Len(sAlign) > 0, " align=""" & sAlign & """", "") & ">" & sValue & "</td>"
                Next

                Dim litSalesPersons As Literal = CType(e.Item.FindControl("litSalesPersons"), Literal)
                Dim s As String = ""
                drArr = dtSalesPersons.Select("ProjectID = " & SQLQuotes(e.Item.DataItem("ProjectID"), DBType.DBString))
                For i As Integer = 0 To drArr.Length - 1
                    If Len(NZStr(drArr(i)("DisplayName"), "")) > 0 Then
                        ' Each name is prefixed with the same-cell break, so names stack on
                        ' separate lines within one Excel cell.
                        s &= "<br style=""mso-data-placement:same-cell;"">" & NZStr(drArr(i)("DisplayName"), "") & " (" & NZStr(drArr(i)("RoleType"), "") & ")"
                    End If
                Next
                ' The break tag is exactly 42 characters long, so Mid from 43 removes only the
                ' first leading break. An empty string shows "&nbsp;" to keep the cell.
                litSalesPersons.Text = IIf(Len(s) > 42, Mid(s, 43), "&nbsp;")

        End Select
    End Sub
End Class
