' The stage tree and spread of SalesListing(Admin)2 (filters, inline edit, CSV), the sales
' outlook per closure month, the sales/project report on screen and as SPExport.xls, and a contact's projects.
' Rows: the stage-tree block of fixture.sql (login 941 zoe, contact person 942, projects 9941-9946 and 9950-9957).
Imports System.Text.RegularExpressions

Public Class SalesGridOutlookReportTests
    Private Const Grid As String = "/iProject/Projects/SalesListing(Admin)2.aspx"
    Private Const Outlook As String = "/iProject/Projects/SalesOutlook.aspx"
    Private Const Report As String = "/iProject/Projects/SalesProjectReport.aspx"

    ' The spread's key column (ProjectID), top to bottom.
    Private Function GridIDs(ByVal Html As String) As String
        Return String.Join(",", Regex.Matches(Html, "name=""fpsProjects\$r\d+c0"" value=""([^""]*)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
    End Function

    ' The forecast and drag-on cells of the outlook, month by month: "$150.00,(-),...|$15.00,...".
    Private Function OutlookCells(ByVal Html As String) As String
        Dim rows = Regex.Matches(Html, "<th class=""cellOutLine"">(Forecast|Drag-on)</th>\s*(.*?)\s*</tr>", RegexOptions.Singleline)
        Return String.Join("|", rows.Cast(Of Match).Select(Function(r) String.Join(",", Regex.Matches(r.Groups(2).Value, ">([^<]*)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value))))
    End Function

    ' The first cell of each report row after the header.
    Private Function ReportIDs(ByVal Html As String) As String
        Dim tbl As String = Regex.Match(Html, "<table[^>]*id=""dgReport"".*?</table>", RegexOptions.Singleline).Value
        Return String.Join(",", Regex.Matches(tbl, "<tr>\s*<td>(\d+)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
    End Function

    <Fact>
    Public Sub StageTreeFiltersSortsAndPagesTheGrid()
        Dim b As New Browser(1)
        Dim html As String = b.GetPage(Grid)
        Assert.Matches("value=""1"" checked=""checked""", html)
        Assert.Matches(">Quoted \(\d+\)</a>", html)
        b.PostBack("txtPjtDetails", "Zircon", "__EVENTTARGET", "btnRefresh2")
        Assert.Equal("9941,9942,9943,9945,9950,9951,9952,9953,9954,9955", GridIDs(b.Html))
        Assert.Contains("id=""lblTotalPages"">2<", b.Html)
        Assert.Equal("9956,9957", GridIDs(b.PostBack("__EVENTTARGET", "NextPage")))
        Assert.Equal("9942,9943", GridIDs(b.PostBack("__EVENTTARGET", "rtvSnP", "__EVENTARGUMENT", "QTD")))
        Assert.Equal("9943,9942", GridIDs(b.PostBack("ddlDgSort", "Title", "__EVENTTARGET", "btnRefresh2")))
        Assert.Equal("9942", GridIDs(b.PostBack("ddlPjtType", "EVT", "__EVENTTARGET", "btnRefresh2")))
    End Sub

    <Fact>
    Public Sub EditedCellsAreSavedByTheirColumnProcedures()
        Dim b As New Browser(1)
        Dim strTitle As String = "Zircon Six " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim strWhere As String = " FROM vwPJTSales_Projects WHERE ProjectID = '9946'"
        b.GetPage(Grid)
        Assert.Equal("9946", GridIDs(b.PostBack("ddlPjtStatus", "All", "txtPjtDetails", "9946", "__EVENTTARGET", "btnRefresh2")))
        ' Title and Type name spPJT_UpdateTitle and spPJT_UpdateType; Client names none, so its edit is dropped.
        b.PostBack("fpsProjects$r0c1", strTitle, "fpsProjects$r0c2", "Someone Else", "fpsProjects$r0c3", "EVT", "__EVENTTARGET", "fpsProjects", "__EVENTARGUMENT", "Update")
        Assert.Contains("value=""" & strTitle & """", b.Html)
        Assert.Contains("name=""fpsProjects$r0c2"" value=""Zircon Ltd""", b.Html)
        Assert.Equal(strTitle & "|Zircon Ltd|EVT", NZStr(ExecSQLScalar("SELECT Title + '|' + Client + '|' + Type" & strWhere)))
        ' Mistake: a type that is no ProjectType key changes nothing and the cell shows the saved type again.
        b.PostBack("fpsProjects$r0c3", "Nope", "__EVENTTARGET", "fpsProjects", "__EVENTARGUMENT", "Update")
        Assert.Contains("name=""fpsProjects$r0c3"" value=""EVT""", b.Html)
        Assert.Equal("EVT", NZStr(ExecSQLScalar("SELECT Type" & strWhere)))
        ' Mistake: zoe only views 9941 (her role, no Edit), so the title procedure changes nothing.
        Dim z As New Browser(941)
        z.GetPage(Grid)
        z.PostBack("txtPjtDetails", "9941", "__EVENTTARGET", "btnRefresh2")
        z.PostBack("fpsProjects$r0c1", "Renamed by zoe", "__EVENTTARGET", "fpsProjects", "__EVENTARGUMENT", "Update")
        Assert.Equal("Zircon One", NZStr(ExecSQLScalar("SELECT Title FROM tblPJTProjects WHERE ProjectID = '9941'")))
    End Sub

    <Fact>
    Public Sub ExportHoldsEveryFilteredRowNotOnlyThePage()
        Dim b As New Browser(1)
        b.GetPage(Grid)
        Assert.Equal(10, GridIDs(b.PostBack("txtPjtDetails", "Zircon", "ddlDgSortDir", " DESC", "__EVENTTARGET", "btnRefresh2")).Split(","c).Length)
        Dim lines As String() = b.PostBack("__EVENTTARGET", "btnExport").TrimStart(ChrW(&HFEFF)).TrimEnd().Split({vbCrLf}, StringSplitOptions.None)
        Assert.StartsWith("text/csv", b.ContentType)
        Assert.StartsWith("ProjectID,Title,Client", lines(0))
        Assert.Equal("9957,9956,9955,9954,9953,9952,9951,9950,9945,9943,9942,9941", String.Join(",", lines.Skip(1).Select(Function(l) l.Split(","c)(0))))
    End Sub

    <Fact>
    Public Sub ViewTypeScopesTreeAndRowsToTheLoginsProjects()
        ' Zoe (no admin, no team setting) gets "My projects" only: her two sales, counts of her own projects.
        Dim z As New Browser(941)
        Dim html As String = z.GetPage(Grid)
        Assert.Matches("<input disabled=""disabled"" id=""rblViewType_0""", html)
        Assert.Matches("value=""3"" checked=""checked""", html)
        Assert.Contains(">Sales (2)</a>", html)
        Assert.Contains(">Quoted (1)</a>", html)
        Assert.Equal("9941,9943", GridIDs(z.PostBack("txtPjtDetails", "Zircon", "__EVENTTARGET", "btnRefresh2")))
        ' Choosing the disabled Admin view is refused.
        Assert.Equal("9941,9943", GridIDs(z.PostBack("rblViewType", "1", "__EVENTTARGET", "rblViewType_0")))
        ' The admin sees every Zircon sale in the Admin view, and none of them in his own My view.
        Dim a As New Browser(1)
        a.GetPage(Grid)
        Assert.Contains("9941,9942,9943", GridIDs(a.PostBack("txtPjtDetails", "Zircon", "__EVENTTARGET", "btnRefresh2")))
        Assert.DoesNotContain("994", GridIDs(a.PostBack("rblViewType", "3", "__EVENTTARGET", "rblViewType_1")))
    End Sub

    <Fact>
    Public Sub FailedColumnProcedureIsShownAndNoColumnsEmptyTheGrid()
        Const Cols As String = "UPDATE tblMainTblCols SET "
        Dim b As New Browser(1)
        Try
            ExecSQLNonQuery(Cols & "OtherData1 = 'spPJT_NoSuchProc' WHERE Module = 'PJT' AND SubModule = 'Listing' AND DBColName = 'Title'")
            b.GetPage(Grid)
            b.PostBack("ddlPjtStatus", "All", "txtPjtDetails", "9945", "__EVENTTARGET", "btnRefresh2")
            b.PostBack("fpsProjects$r0c1", "Zircon Five x", "__EVENTTARGET", "fpsProjects", "__EVENTARGUMENT", "Update")
            Assert.Matches("id=""lblError""[^>]*>SQL Err: ", b.Html)
            Assert.Contains("value=""Zircon Five x""", b.Html)
            Assert.Equal(1, Count("tblPJTProjects WHERE ProjectID = '9945' AND Title = 'Zircon Five'"))
            ' With no columns configured, Refresh empties the grid, hides paging and Export sends nothing.
            ExecSQLNonQuery(Cols & "SubModule = 'ListingOff' WHERE Module = 'PJT' AND SubModule = 'Listing'")
            Assert.Equal("", GridIDs(b.PostBack("__EVENTTARGET", "btnRefresh2")))
            Assert.DoesNotContain("id=""pnlPaging""", b.Html)
            b.PostBack("__EVENTTARGET", "btnExport")
            Assert.StartsWith("text/html", b.ContentType)
        Finally
            ExecSQLNonQuery(Cols & "SubModule = 'Listing' WHERE Module = 'PJT' AND SubModule = 'ListingOff'")
            ExecSQLNonQuery(Cols & "OtherData1 = 'spPJT_UpdateTitle' WHERE Module = 'PJT' AND SubModule = 'Listing' AND DBColName = 'Title'")
        End Try
    End Sub

    <Fact>
    Public Sub RefreshKeepsTheViewTypesAndATopStageListsItsOwnProjects()
        ' zoe's only view is My projects; refresh postbacks (hRefresh) keep it and clear hRefresh.
        Dim z As New Browser(941)
        z.GetPage(Grid)
        z.PostBack("hRefresh", "1")
        Assert.Matches("value=""3"" checked=""checked""", z.PostBack("hRefresh", "1"))
        Assert.Contains("id=""hRefresh"" type=""hidden"" value="""" />", z.Html)
        ' A project whose stage is the top stage Sales itself is listed under Sales.
        ExecSQLNonQuery("INSERT INTO tblPJTProjects (ProjectID, Title, Status, CreatedBy) VALUES ('I16-S', 'Top stage sale', 'Sales', 1)")
        Try
            Dim a As New Browser(1)
            a.GetPage(Grid)
            Assert.Equal("I16-S", GridIDs(a.PostBack("txtPjtDetails", "Top stage", "__EVENTTARGET", "rtvSnP", "__EVENTARGUMENT", "Sales")))
        Finally
            ExecSQLNonQuery("DELETE FROM tblPJTProjects WHERE ProjectID = 'I16-S'")
        End Try
    End Sub

    <Fact>
    Public Sub OutlookShowsForecastAndDragOnPerClosureMonth()
        Dim b As New Browser(2)
        Dim html As String = b.GetPage(Outlook)
        Dim months = Regex.Matches(html, "<th class=""cellOutLine"">(\w{3} \d{4})</th>")
        Assert.Equal(3, months.Count)
        Assert.Equal(Today.ToString("MMM yyyy", Globalization.CultureInfo.InvariantCulture), months(0).Groups(1).Value)
        Assert.Contains("name=""txtEndDate"" value=""" & Format(New Date(Today.Year, Today.Month, 1).AddMonths(3).AddDays(-1), "d MMM yyyy") & """", html)
        ' 2091: Jan holds 9941 and 9942, Feb only a production project (left out), Mar 9943 without drag-on.
        html = b.PostBack("txtStartDate", "1 Jan 2091", "txtEndDate", "31 Mar 2091")
        Assert.Contains(">Jan 2091</th><th class=""cellOutLine"">Feb 2091</th><th class=""cellOutLine"">Mar 2091<", html)
        Assert.Equal("$150.00,(-),$70.00|$15.00,(-),(-)", OutlookCells(html))
        ' Mistake: an end before the start shows the error once, on a date change as on a filter change.
        Assert.Contains(">Error! You cannot choose an end date earlier than the start date!<", b.PostBack("txtEndDate", "1 Dec 2090"))
        Assert.Contains(">Error! You cannot choose an end date earlier than the start date!<", b.PostBack("ddlConfidence", "50", "__EVENTTARGET", "ddlConfidence"))
    End Sub

    <Fact>
    Public Sub OutlookMonthsFollowConfidenceTypeAndTheDateRange()
        Dim b As New Browser(2)
        b.GetPage(Outlook)
        b.PostBack("txtStartDate", "1 Jan 2091", "txtEndDate", "31 Mar 2091")
        Assert.Equal("$100.00,(-),$70.00|$10.00,(-),(-)", OutlookCells(b.PostBack("ddlConfidence", "50", "__EVENTTARGET", "ddlConfidence")))
        Assert.Equal("(-),(-),(-)|(-),(-),(-)", OutlookCells(b.PostBack("ddlProjectType", "EVT", "__EVENTTARGET", "ddlProjectType")))
        Assert.Equal("$50.00,(-),(-)|$5.00,(-),(-)", OutlookCells(b.PostBack("ddlConfidence", "", "__EVENTTARGET", "ddlConfidence")))
        ' A closure after the end date is left out of its month (9943 on 31 Mar); the end date itself is in (9945, 1 Apr).
        b.PostBack("ddlProjectType", "", "__EVENTTARGET", "ddlProjectType")
        Assert.Equal("$150.00,(-),(-)|$15.00,(-),(-)", OutlookCells(b.PostBack("txtEndDate", "30 Mar 2091")))
        Assert.Equal("$150.00,(-),$70.00,$30.00|$15.00,(-),(-),$3.00", OutlookCells(b.PostBack("txtEndDate", "1 Apr 2091")))
    End Sub

    <Fact>
    Public Sub ReportListsProjectsOfTheFilters()
        Dim b As New Browser(2)
        b.GetPage(Report)
        Assert.Equal("9941,9942,9943,9944,9945,9946", ReportIDs(b.PostBack("txtID", "994", "btnGenerate", "Generate")))
        Assert.Equal("9941,9942,9943,9945", ReportIDs(b.PostBack("chkProjects", Nothing, "btnGenerate", "Generate")))
        Assert.Equal("9941,9943", ReportIDs(b.PostBack("ddlPersons", "Zoe Zircon", "btnGenerate", "Generate")))
        ' Mistake: nothing matches; the grid empties.
        Assert.Equal("", ReportIDs(b.PostBack("txtID", "nomatch", "btnGenerate", "Generate")))
    End Sub

    <Fact>
    Public Sub ReportExcelHoldsTheSameRows()
        Dim b As New Browser(2)
        b.GetPage(Report)
        Assert.Equal("9943,9945", ReportIDs(b.PostBack("txtID", "994", "chkProjects", Nothing, "dteFrom", "1 Dec 2090", "btnGenerate", "Generate")))
        Dim xls As String = b.PostBack("btnExcel", "Excel")
        Assert.StartsWith("application/vnd.ms-excel", b.ContentType)
        Assert.Equal("9943,9945", String.Join(",", Regex.Matches(xls, "<tr><td>(\d+)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value)))
        Assert.Contains("<th>ProjectID</th><th>Title</th>", xls)
        ' Nothing matches: the sheet holds the header only
        b.GetPage(Report)
        xls = b.PostBack("txtID", "nomatch", "btnExcel", "Excel")
        Assert.StartsWith("application/vnd.ms-excel", b.ContentType)
        Assert.Contains("<th>ProjectID</th>", xls)
        Assert.DoesNotContain("<td>", xls)
    End Sub

    <Fact>
    Public Sub ContactProjectsListsThePersonsProjects()
        Dim b As New Browser(2)
        Dim html As String = b.GetPage("/iProject/Projects/ContactProjects.aspx?PID=942")
        Assert.Equal("9946,9945,9944,9943,9942,9941", String.Join(",", Regex.Matches(html, "PID=(\d+)"" target").Cast(Of Match).Select(Function(m) m.Groups(1).Value)))
        Assert.Contains("onMouseOver=""highlight(this, 1)""", html)
        Assert.Contains("<td>Zircon Ltd</td><td>Quoted</td>", html)
        Assert.Contains("No records found.", b.GetPage("/iProject/Projects/ContactProjects.aspx?PID=999999"))
    End Sub
End Class
