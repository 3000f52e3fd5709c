Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class PLDownload
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' These tables are filled by LoadPL and then read by rptProjects_ItemDataBound for each
    ''' repeater row, so they must be loaded before rptProjects.DataBind runs.
    ''' </summary>
    Protected dtODHeader, dtODItem, dtETItem, dtMyRoles As DataTable

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Only the first request builds the export; it replaces the page's normal output with the
    ''' repeater markup sent as an Excel attachment.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsPostBack = False Then
            System.Web.HttpContext.Current.Response.Clear()
            System.Web.HttpContext.Current.Response.Buffer = True
            System.Web.HttpContext.Current.Response.ContentEncoding = Encoding.UTF8
            System.Web.HttpContext.Current.Response.Charset = ""

            ' The file name takes the decoded Status query value, or "Pending" when Status is
            ' empty, plus today's date as yyyyMMdd.
            System.Web.HttpContext.Current.Response.AddHeader("Content-Disposition", "attachment; filename=ProjectListing_" & IIf(Request.QueryString("Status") = "", "Pending", System.Web.HttpUtility.UrlDecode(Request.QueryString("Status"))) & "_" & Format(Now(), "yyyyMMdd") & ".xls")

            System.Web.HttpContext.Current.Response.ContentType = "application/vnd.ms-excel"

            ' LoadPL must run before rendering because it binds rptProjects, and that binding is
            ' what fills every row's cells.
            LoadPL() ' Load display

            Dim sb As New StringWriter
            Dim htw As New HtmlTextWriter(sb)
            ' Only the repeater is rendered, into a string, so the download holds just the table
            ' markup and not the rest of the page.
            rptProjects.RenderControl(htw)

            ' The length is counted in UTF-8 bytes to match the ContentEncoding set above;
            ' counting characters would understate it for any non-ASCII text.
            System.Web.HttpContext.Current.Response.AddHeader("Content-Length", Encoding.UTF8.GetByteCount(sb.ToString))
            System.Web.HttpContext.Current.Response.Write(sb.ToString)
            ' Ending the response here stops the page from writing its own markup after the
            ' exported table.
            System.Web.HttpContext.Current.Response.End()
        End If
    End Sub

    ''' <summary>
    ''' LoadPL builds one shared FROM clause, gets the matching project IDs once, then runs the
    ''' per-project detail queries against that key list before binding the main grid.
    ''' </summary>
    Private Function LoadPL() As String
        Dim strSQL, strWhere As String
        Dim strCond As String = ""

        ' The header row lists the custom field names; when PJType is given, only the fields
        ' linked to that project type are included, ordered by FieldName.
        strSQL = "SELECT FN.FieldName, FN.FieldType FROM tblPJTFieldNames FN" & _
                    IIf(Len(Request.QueryString("PJType")) > 0, " INNER JOIN tblPJTTypeFieldNames TFN ON TFN.FieldName = FN.FieldName WHERE ProjectType = " & SQLQuotes(System.Web.HttpUtility.UrlDecode(Request.QueryString("PJType")), DBType.DBStringN), "") & _
                  " ORDER BY FN.FieldName"
        dtODHeader = New DataTable

        ExecSQLDR(strSQL, dtODHeader, 240, False, "")

        ' Mid from position 6 removes the leading " AND " (five characters), so " AND Type = x"
        ' becomes "Type = x"; an empty string stays empty and adds no WHERE.
        strWhere = Mid(IIf(Len(Request.QueryString("PJType")) > 0, " AND Type = " & SQLQuotes(System.Web.HttpUtility.UrlDecode(Request.QueryString("PJType")), DBType.DBStringN), ""), 6)

        ' This FROM/WHERE text is reused by both the key query and the main listing, so both see
        ' the same projects. When Status is given, it matches that status key exactly; otherwise
        ' getTypeCond builds the status condition from the Type value.
        strSQL = " FROM (tblPJTProjects P INNER JOIN tblPJTProjectJobs J ON P.ProjectID = J.ProjectID AND J.Job = ''" & _
                        " INNER JOIN tblPJTLookup LKPT ON J.Type = LKPT.LookupKey AND LKPT.LookupCat = N'ProjectType'" & _
                              IIf(Len(Request.QueryString("PJTypeF")) > 0, " AND LKPT.Description LIKE " & SQLQuotes(System.Web.HttpUtility.UrlDecode(Request.QueryString("PJTypeF")) & "%", DBType.DBStringN), "") & _
                        " INNER JOIN tblPJTLookup LKPS ON P.Status = LKPS.LookupKey AND LKPS.LookupCat = 'Status'" & _
                              If(Len(Request.QueryString("Status")) > 0, " AND LKPS.LookupKey = " & SQLQuotes(System.Web.HttpUtility.UrlDecode(Request.QueryString("Status")), DBType.DBStringN), getTypeCond(System.Web.HttpUtility.UrlDecode(Request.QueryString("Type")), "LKPS", False)) & _
                                   ") INNER JOIN tblPJTProjectRoles R ON P.ProjectID = R.ProjectID AND R.Job = J.Job AND " & iContact.iContact.GetRolecipientString2("RoleID", -1) & _
                                   IIf(Len(strWhere) > 0, " WHERE " & strWhere, "")

        ' The key list, in the form "(k1, k2, ...)", limits every later detail query to the
        ' projects in this listing.
        Dim strKeys As String = GetKeysString("SELECT DISTINCT P.ProjectID" & strSQL)
        ' SafeSortBy returns an empty string for any unknown column, so bad input falls back to
        ' sorting by P.ProjectID and never reaches the ORDER BY as raw text.
        Dim strSortBy As String = SafeSortBy(System.Web.HttpUtility.UrlDecode(Request.QueryString("SortBy")))
        If strSortBy = "" Then strSortBy = "P.ProjectID"

        ' GROUP BY collapses the extra rows produced by the role join into one row per project.
        ' When sorting by another column, ProjectID is added as a tie-breaker with the same
        ' direction; for example, SortBy=Title and SortDir=desc gives "ORDER BY Title DESC,
        ' P.ProjectID DESC".
        strSQL = "SELECT P.ProjectID, Title, Remarks, Client, CRoleID, LKPT.Description AS PType, LKPS.Description AS PStatus" & strSQL & _
                                " GROUP BY " & _
                                        "P.ProjectID, Title, Remarks, Client, CRoleID, LKPT.Description, LKPS.Description" & _
                            " ORDER BY " & strSortBy & _
                                        SafeSortDir(System.Web.HttpUtility.UrlDecode(Request.QueryString("SortDir"))) & _
                                        IIf(strSortBy = "P.ProjectID", "", ", P.ProjectID" & SafeSortDir(System.Web.HttpUtility.UrlDecode(Request.QueryString("SortDir"))))

        Dim dt As New DataTable
        ExecSQLDR(strSQL, dt, 240, False, "")

        ' For each listed project's main job (Job = ''), this gets one event with its
        ' EventStartDate, chosen by the earliest start date and then the lowest ContactID. It also
        ' counts overdue open tasks (OD: status not X or C and due before now) and all open tasks
        ' (AT). ISNULL turns missing counts into 0.
        strSQL = "SELECT J.ProjectID, Event, EventStartDate, ISNULL(OD,0) AS OD, ISNULL(AT,0) AS AT" & _
                        " FROM tblPJTProjectJobs J" & _
                            " LEFT OUTER JOIN (SELECT DISTINCT Event, EventStartDate, ProjectID, Job" & _
                                                " FROM vwPJTEventRoles WHERE ContactID IN " & _
                                                "(SELECT MIN(ContactID) FROM vwPJTEventRoles ER WHERE EventStartDate IN " & _
                                                   "(SELECT Min(EventStartDate) FROM vwPJTEventRoles WHERE ProjectID = ER.ProjectID AND Job = ER.Job AND " & iContact.iContact.GetRolecipientString2("RoleID", -1) & " GROUP BY ProjectID, Job) AND " & iContact.iContact.GetRolecipientString2("RoleID", -1) & _
                                                    " GROUP BY ProjectID, Job)) E ON E.ProjecTID = J.ProjectID AND E.Job = J.Job" & _
                            " LEFT OUTER JOIN (SELECT COUNT(RoleID) AS OD, ProjectID, Job" & _
                                                " FROM vwPJTTaskRoles" & _
                                                 " WHERE OStatus <> 'X' AND OStatus <> 'C' AND TaskDueDate < GETDATE() AND " & iContact.iContact.GetRolecipientString2("RoleID", -1) & _
                                                " GROUP BY ProjectID, Job) ODC ON ODC.ProjectID = J.ProjectID AND ODC.Job = J.Job" & _
                            " LEFT OUTER JOIN (SELECT COUNT(RoleID) AS AT, ProjectID, Job" & _
                                                " FROM vwPJTTaskRoles" & _
                                                 " WHERE OStatus <> 'X' AND OStatus <> 'C' AND " & iContact.iContact.GetRolecipientString2("RoleID", -1) & _
                                                " GROUP BY ProjectID, Job) ATC ON ATC.ProjectID = J.ProjectID AND ATC.Job = J.Job" & _
                            " WHERE J.Job = '' AND J.ProjectID IN " & strKeys

        dtETItem = New DataTable

        ExecSQLDR(strSQL, dtETItem, 240, False, "")

        ' The custom field values are joined to the type's field list, so only fields that belong
        ' to the project's type come back; this matches the header filtering when PJType is set.
        strSQL = "SELECT PD.ProjectID, PD.FieldName, FieldData" & _
                        " FROM tblPJTProjectData PD" & _
                            " INNER JOIN tblPJTProjectJobs PJ ON PD.ProjectID = PJ.ProjectID AND PD.Job = PJ.Job" & _
                            " INNER JOIN tblPJTTypeFieldNames TFN ON PD.FieldName = TFN.FieldName AND PJ.Type = TFN.ProjectType" & _
                        " WHERE PJ.Job = '' AND PD.ProjectID IN " & strKeys & _
                            IIf(Len(Request.QueryString("PJType")) > 0, " AND ProjectType = " & SQLQuotes(System.Web.HttpUtility.UrlDecode(Request.QueryString("PJType")), DBType.DBStringN), "") & _
                        " ORDER BY PD.ProjectID, PD.FieldName"

        dtODItem = New DataTable

        ExecSQLDR(strSQL, dtODItem, 240, False, "")

        ' These are the current login's own roles on each listed project, shown in the "my role"
        ' column.
        strSQL = "SELECT ProjectID, RoleType" & _
                        " FROM vwPJTProjectRoles WHERE Job = ''" & _
                            " AND LoginID=" & IGWebAppSecure.Main.GetCurrentLoginID() & _
                            " AND ProjectID IN " & strKeys

        dtMyRoles = New DataTable

        ExecSQLDR(strSQL, dtMyRoles, 240, False, "")

        ' DataBind raises ItemDataBound for the header and each row, and that handler reads the
        ' three detail tables filled above.
        rptProjects.DataSource = dt
        rptProjects.DataBind()

        Return strCond
    End Function

    ''' <summary>
    ''' This is the allowlist of sortable column names. The entries returned come from this list, so
    ''' the SQL always gets its exact casing.
    ''' </summary>
    Private Shared ReadOnly SortColumns As String() = {"P.ProjectID", "ProjectID", "Title", "Remarks", "Client", "CRoleID", "PType", "PStatus", "LKPT.Description", "LKPS.Description"}

    ''' <summary>
    ''' The value is split on commas, and each piece must be a known column optionally followed by
    ''' ASC or DESC. Any bad piece rejects the whole value. For example, "title desc, pstatus" gives
    ''' "Title DESC, PStatus", while "title desc x" gives "".
    ''' </summary>
    Private Shared Function SafeSortBy(ByVal strValue As String) As String
        If strValue Is Nothing Then Return ""
        Dim sbOrder As New StringBuilder
        For Each strItem As String In strValue.Split(","c)
            Dim parts As String() = strItem.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length = 0 OrElse parts.Length > 2 Then Return ""
            Dim strPart As String = parts(0)
            Dim strCol As String = Array.Find(SortColumns, Function(c) String.Equals(c, strPart, StringComparison.OrdinalIgnoreCase))
            If strCol Is Nothing Then Return ""
            If sbOrder.Length > 0 Then sbOrder.Append(", ")
            sbOrder.Append(strCol)
            If parts.Length = 2 Then
                Dim strDir As String = SafeSortDir(parts(1))
                If strDir = "" Then Return ""
                sbOrder.Append(strDir)
            End If
        Next
        Return sbOrder.ToString()
    End Function

    ''' <summary>
    ''' The result includes a leading space so it can be added straight after a column name;
    ''' anything other than ASC or DESC returns "", which leaves the SQL default ascending order.
    ''' </summary>
    Private Shared Function SafeSortDir(ByVal strValue As String) As String
        Select Case UCase(Trim(strValue))
            Case "ASC", "DESC"
                Return " " & UCase(Trim(strValue))
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' The first column of each returned row is quoted and joined into a parenthesised list for use
    ''' in an IN clause; a numeric key is still quoted as a Unicode string. If ExecSQLDR returns
    ''' zero or less, DefaultKey alone forms the list.
    ''' </summary>
    Function GetKeysString(ByVal strSQL As String, Optional ByVal DefaultKey As Object = Nothing) As String
        Dim dt As New DataTable
        Dim rst As DataRow
        Dim strKeys As String = ""

        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            For Each rst In dt.Rows
                If IsNumeric(rst(0)) Then
                    strKeys = strKeys & ", " & SQLQuotes(rst(0), DBType.DBStringN)
                ElseIf IsDate(rst(0)) Then
                    strKeys = strKeys & ", " & SQLQuotes(rst(0), DBType.DBDateTime)
                Else
                    strKeys = strKeys & ", " & SQLQuotes(NZStr(rst(0), ""), DBType.DBStringN)
                End If
            Next

            ' Mid from position 3 drops the leading ", " left by the loop; if nothing was
            ' appended, N'' is used so the IN list is never empty SQL.
            If Len(strKeys) > 2 Then
                strKeys = Mid(strKeys, 3)
            Else
                strKeys = "N''"
            End If
        Else
            If IsNumeric(DefaultKey) Then
                strKeys = strKeys & SQLQuotes(DefaultKey, DBType.DBNumeric)
            ElseIf IsDate(DefaultKey) Then
                strKeys = strKeys & SQLQuotes(DefaultKey, DBType.DBDateTime)
            Else
                strKeys = strKeys & SQLQuotes(DefaultKey, DBType.DBStringN)
            End If
        End If

        Return "(" & strKeys & ")"
    End Function

    ''' <summary>
    ''' For the header, the nested field-name repeater is bound. For each data row, the extra cells
    ''' are filled by looking up the row's ProjectID in the detail tables loaded by LoadPL.
    ''' </summary>
    Private Sub rptProjects_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptProjects.ItemDataBound
        Select Case e.Item.ItemType
            Case ListItemType.Header
                Dim tmp As Repeater = e.Item.FindControl("rptODHeader")

                tmp.DataSource = dtODHeader
                tmp.DataBind()
            Case ListItemType.AlternatingItem, ListItemType.Item
                Dim litODT As Literal = e.Item.FindControl("litODT")
                Dim litAT As Literal = e.Item.FindControl("litAT")
                Dim litEvent As Literal = e.Item.FindControl("litEvent")
                Dim litEventDate As Literal = e.Item.FindControl("litEventDate")
                Dim litOD As Literal = e.Item.FindControl("litOD")
                Dim r() As DataRow
                Dim strAlign As String
                Dim strData As String
                Dim intCount As Integer

                ' DataTable.Select takes a filter expression, so ProjectID is quoted as a string
                ' literal to match the key column.
                r = dtETItem.Select("ProjectID = " & SQLQuotes(NZStr(e.Item.DataItem("ProjectID"), ""), DBType.DBString))
                If r.Length > 0 Then
                    With r(0)
                        litODT.Text = NZInt(.Item("OD"), 0)
                        litAT.Text = "/" & NZInt(.Item("AT"), 0)
                        If IsDate(.Item("EventStartDate")) Then
                            ' The mso-data-placement:same-cell style makes Excel keep this line
                            ' break inside the same cell instead of starting a new row.
                            litEventDate.Text = "<br style=""mso-data-placement:same-cell;"">" & Format(.Item("EventStartDate"), "d MMM yyyy")
                            litEvent.Text = HttpUtility.HtmlEncode(NZStr(.Item("Event"), ""))
                        Else
                            ' "(nil)" is shown only when a matching row exists but has no valid
                            ' event date; with no matching row, all four literals keep their
                            ' markup defaults.
                            litEvent.Text = "(nil)"
                        End If
                    End With
                End If

                ' One cell is written per header field, in dtODHeader order, so the data cells
                ' line up with the header columns even when a project has no value for a field.
                For intCount = 0 To dtODHeader.Rows.Count - 1
                    With dtODHeader.Rows(intCount)
                        r = dtODItem.Select("ProjectID = " & SQLQuotes(e.Item.DataItem("ProjectID"), DBType.DBString) & " AND FieldName = " & SQLQuotes(.Item("FieldName"), DBType.DBString))
                        If r.Length > 0 Then
                            ' Date, number and currency values are right-aligned and show a
                            ' non-breaking space when the value fails to parse. Other types are
                            ' HTML-encoded as text.
                            Select Case NZInt(.Item("FieldType"), 0)
                                Case iProject.FieldType.FTDate
                                    strAlign = "right"
                                    If IsDate(r(0).Item("FieldData")) Then
                                        strData = Format(CDate(r(0).Item("FieldData")), "d MMM yyyy")
                                    Else
                                        strData = "&nbsp;"
                                    End If
                                Case iProject.FieldType.FTNumber
                                    strAlign = "right"
                                    If IsNumeric(r(0).Item("FieldData")) Then
                                        strData = r(0).Item("FieldData")
                                    Else
                                        strData = "&nbsp;"
                                    End If
                                Case iProject.FieldType.FTCurrency
                                    strAlign = "right"
                                    If IsNumeric(r(0).Item("FieldData")) Then
                                        ' For example, a stored value of 1234.5 is shown as
                                        ' "$1,234.50".
                                        strData = Format(NZDec(r(0).Item("FieldData"), 0), "$#,##0.00")
                                    Else
                                        strData = "&nbsp;"
                                    End If
                                Case Else
                                    strAlign = ""
                                    strData = If(IsDBNull(r(0).Item("FieldData")), "&nbsp;", HttpUtility.HtmlEncode(CStr(r(0).Item("FieldData"))))
                            End Select
                        Else
                            strAlign = ""
                            strData = "&nbsp;"
                        End If
                    End With
                    ' The cells are appended to the literal's existing text, building the row's
                    ' custom-field section; the align attribute appears only when strAlign is set.
                    litOD.Text &= "<td" & IIf(Len(strAlign) > 0, " align=""" & strAlign & """", "") & ">" & strData & "</td>"
                Next

                Dim litMyRole As Literal = e.Item.FindControl("litMyRole")
                Dim strRoleType As String

                ' Only the first matching role row is shown; an empty RoleType or no match shows a
                ' non-breaking space so the cell still renders.
                r = dtMyRoles.Select("ProjectID = " & SQLQuotes(e.Item.DataItem("ProjectID"), DBType.DBString))
                If r.Length > 0 Then
                    strRoleType = NZStr(r(0).Item("RoleType"), "")
                    litMyRole.Text = IIf(Len(strRoleType) > 0, strRoleType, "&nbsp;")
                Else
                    litMyRole.Text = "&nbsp;"
                End If
        End Select
    End Sub
End Class
