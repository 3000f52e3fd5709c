' The pipeline listings filter by type and status, sort and page; the (Admin) listings add the
' staff filter over what the login may see.
Imports System.Text.RegularExpressions

''' <summary>
''' Drives the pipeline listing pages as given logins and checks the grid rows, the status counts
''' and the paging links in the returned HTML.
''' </summary>
Public Class ListingTests

    ' The project IDs of the grid's rows, in order.
    Friend Shared Function Rows(ByVal Html As String) As String
        ' IDs are taken from each row's viewer link, in page order, joined with commas.
        Return String.Join(",", Regex.Matches(Html, "<td><a href='PJTViewer\.htm\?PID=([^']+)' target=""_blank"">").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
    End Function

    ' The postback target of the link button Control in the grid row of project PID.
    Friend Shared Function RowTarget(ByVal Html As String, ByVal PID As String, ByVal Control As String) As String
        ' Singleline lets .*? cross line breaks, stopping at the first </tr> after the project's
        ' link, so only that row is searched.
        Dim row As String = Regex.Match(Html, "PJTViewer\.htm\?PID=" & PID & "' target.*?</tr>", RegexOptions.Singleline).Value
        ' ASP.NET writes the postback quotes as &#39;. The capture is the whole control path
        ' ending in $Control, which can then be posted as __EVENTTARGET.
        Return Regex.Match(row, "__doPostBack\(&#39;([^&]*\$" & Control & ")&#39;").Groups(1).Value
    End Function

    <Fact>
    Public Sub OwnSalesListingFiltersSortsAndPages()
        Dim b As New Browser(81)
        Dim html As String = b.GetPage("/iProject/Projects/SalesListing.aspx?Type=Sales")
        ' All Active is the sum of the band's statuses: 8 prospects plus 3 quoted gives 11.
        Assert.Contains(">All Active (11)<", html)
        Assert.Contains(">Prospect (8)<", html)
        Assert.Contains(">Quoted (3)<", html)
        Assert.Contains(">Completed (0)<", html)
        ' The first page holds ten rows in ascending ID order, and the eleventh row waits for the
        ' next page.
        Assert.Equal("9801,9802,9803,9804,9805,9806,9807,9808,9809,9810", Rows(html))
        Assert.Contains("<span id=""lblResultCount"">11</span>", html)
        Assert.Contains("Sales Person", html)

        ' NextPage shows the remaining row, and PrevPage returns to the start.
        html = b.PostBack("__EVENTTARGET", "NextPage")
        Assert.Equal("9811", Rows(html))
        html = b.PostBack("__EVENTTARGET", "PrevPage")
        Assert.StartsWith("9801,", Rows(html))

        ' Descending order puts the last IDs first on page one.
        html = b.PostBack("__EVENTTARGET", "ddlDgSortDir", "ddlDgSortDir", " DESC")
        Assert.StartsWith("9811,9810,", Rows(html))
        html = b.PostBack("__EVENTTARGET", "ddlProjectType", "ddlProjectType", "EVT")
        Assert.Equal("9802", Rows(html))
        Assert.Contains(">All Active (1)<", html)

        ' The type dropdown is posted back empty while the filter text is submitted, so the text
        ' alone finds no project.
        html = b.PostBack("ddlProjectType", "", "txtFilter", "Zzz", "btnFilter", "Filter")
        Assert.Contains("No projects found.", html)

        ' This is the URL a funnel bar opens, with Status=QTD and page size 10. It lists only the
        ' three quoted projects.
        html = b.GetPage("/iProject/Projects/SalesListing.aspx?Type=2&PJType=&Status=QTD&PS=10&PJTypeF=")
        Assert.Equal("9801,9802,9803", Rows(html))
        ' The chosen status row is rendered inert (onclick returns false) and shows its count.
        Assert.Contains("class=""SelFunnelRow"" style=""width:100%"" onclick=""return false;""><div id=""dvStatus2"">Quoted (3)", html)
    End Sub

    <Fact>
    Public Sub SalesAndProductionBandsKeepApart()
        ' Login 83 sees only production statuses, and Completed is counted but not listed among
        ' the active rows.
        Dim html As String = New Browser(83).GetPage("/iProject/Projects/PJTListing.aspx")
        Assert.Contains(">All Active (1)<", html)
        Assert.Contains(">In Progress (1)<", html)
        Assert.Contains(">Completed (1)<", html)
        Assert.DoesNotContain(">Quoted (", html)
        Assert.Equal("9821", Rows(html))
        Assert.Contains("Project Manager", html)
        ' Status=DONE lists the completed project that the default active view leaves out.
        Assert.Equal("9822", Rows(New Browser(83).GetPage("/iProject/Projects/PJTListing.aspx?Type=3&PJType=&Status=DONE&PS=10&PJTypeF=")))

        ' Neither band leaks into the other: login 83 has no sales projects, and login 81 has no
        ' production ones.
        Assert.Contains("No projects found.", New Browser(83).GetPage("/iProject/Projects/SalesListing.aspx"))
        html = New Browser(81).GetPage("/iProject/Projects/PJTListing.aspx")
        Assert.Contains("No projects found.", html)
        Assert.Contains(">All Active (0)<", html)
    End Sub

    <Fact>
    Public Sub TeamListingsScopeByStaffAndWhatTheLoginMaySee()
        Dim b As New Browser(82)    ' tess8: views sam8's 11 sales, holds 9812
        Dim html As String = b.GetPage("/iProject/Projects/SalesListing(Admin).aspx?Type=Sales")
        ' The team listing adds login 82's own project to the 11 it views, giving 12.
        Assert.Contains(">All Active (12)<", html)
        Assert.Contains("<span id=""lblResultCount"">12</span>", html)
        Assert.Contains("Sam Seller (Sales Person)", html)
        ' With ten rows per page, the last page holds rows 11 and 12.
        html = b.PostBack("__EVENTTARGET", "LastPage")
        Assert.Equal("9811,9812", Rows(html))

        ' The dropdown's posted field name is read from the page rather than written out.
        Dim ddl As String = b.FieldName("ddlSalesPersons")
        html = b.PostBack("__EVENTTARGET", ddl, ddl, "81")
        Assert.Contains(">All Active (11)<", html)
        Assert.Contains("<span id=""lblResultCount"">11</span>", html)
        ' After choosing staff 81, the status links carry LID=81.
        Assert.Contains("SalesListing(Admin).aspx?Type=2&PJType=&Status=PRS&PS=10&LID=81", html)
        html = b.PostBack("__EVENTTARGET", ddl, ddl, "82")
        ' Choosing login 82 itself leaves only its own project.
        Assert.Equal("9812", Rows(html))

        html = b.GetPage("/iProject/Projects/PJTListing(Admin).aspx")
        Assert.Equal("9821", Rows(html))
        Assert.Contains("Pat Producer (Project Manager)", html)
        Assert.Contains(">Pat Producer</option>", html)

        ' Login 81's own listing must not show login 82's project.
        Assert.DoesNotContain("9812", New Browser(81).GetPage("/iProject/Projects/SalesListing.aspx"))
    End Sub

    ' sam8's events: 9801 on 1 Feb ("Sooner") and 1 Mar 2091 ("Later"), 9802 on 1 Mar 2091.
    Friend Const AddEvents As String = "INSERT INTO tblPJTEvents (ContactID, RoleID, Event, EventStartDate, ProjectID, Job) VALUES " & _
        "(98001, 8101, 'Later', '2091-03-01', '9801', ''), (98002, 8101, 'Sooner', '2091-02-01', '9801', ''), (98003, 8101, 'Other', '2091-03-01', '9802', '');"
    ''' <summary>
    ''' The range covers exactly the three ContactIDs that AddEvents inserts.
    ''' </summary>
    Friend Const DropEvents As String = "DELETE FROM tblPJTEvents WHERE ContactID BETWEEN 98001 AND 98003;"

    <Fact>
    Public Sub SalesGridsTakeSalesPersonRolesAndEachRowsOwnNextEvent()
        Try
            ' Role 8103 is added as PM on 9801, so that login holds a role there that is not
            ' SalesPerson.
            ExecSQLNonQuery(AddEvents & "INSERT INTO tblPJTProjectRoles (ProjectID, Job, RoleID, RoleType) VALUES ('9801', '', 8103, 'PM')")
            Dim html As String = New Browser(83).GetPage("/iProject/Projects/SalesListing.aspx")    ' pat8 is no sales person on 9801
            ' A PM role does not count toward the sales grids, so both login 83's own listing and
            ' the team listing filtered to LID=83 stay empty.
            Assert.Contains(">All Active (0)<", html)
            Assert.Contains("No projects found.", html)
            Assert.Contains("No projects found.", New Browser(82).GetPage("/iProject/Projects/SalesListing(Admin).aspx?Type=Sales&LID=83"))

            ' Of 9801's two events, the earlier one (1 Feb) is shown as its next event.
            Assert.Contains(">Sooner</a>", New Browser(81).GetPage("/iProject/Projects/SalesListing.aspx"))
            html = New Browser(82).GetPage("/iProject/Projects/SalesListing(Admin).aspx?Type=Sales&LID=81")
            Assert.Contains(">Sooner</a>", html)
            ' 9802's event on 1 Mar must not replace 9801's own next event, so "Later" stays
            ' hidden.
            Assert.DoesNotContain(">Later</a>", html)
        Finally
            ExecSQLNonQuery(DropEvents & "DELETE FROM tblPJTProjectRoles WHERE ProjectID = '9801' AND RoleID = 8103")
        End Try
    End Sub

    ' Stored text (an event name, a text field) is shown as text, in the grid and in the sheet.
    <Fact>
    Public Sub StoredTextIsShownAsText()
        Try
            ' The event name holds an ampersand, and the field name holds a backslash, so both
            ' encoding and field lookup are exercised.
            ExecSQLNonQuery(AddEvents & "UPDATE tblPJTEvents SET Event = 'Tea & cake' WHERE ContactID = 98002;" &
                            "INSERT INTO tblPJTTypeFieldNames (ProjectType, FieldName) VALUES ('GEN', 'Spec\Notes');" &
                            "INSERT INTO tblPJTProjectData (ProjectID, Job, FieldName, FieldData, CreatedBy) VALUES ('9801', '', 'Spec\Notes', 'Bring A&B', 1)")
            ' Each entry is "login page", split on the space. It covers the own and team listings
            ' and their downloads.
            For Each strPage As String In {"81 SalesListing.aspx", "81 PJTListing.aspx?Type=Sales", "81 PLDownload.aspx?Type=2&Status=",
                                           "82 SalesListing(Admin).aspx?Type=Sales&LID=81", "82 PJTListing(Admin).aspx?Type=Sales&LID=81",
                                           "82 SLADownload.aspx?Type=2&Status=&LID=81", "82 PLADownload.aspx?Type=2&Status=&LID=81"}
                Dim html As String = New Browser(CInt(strPage.Split(" "c)(0))).GetPage("/iProject/Projects/" & strPage.Split(" "c)(1))
                ' The ampersand must arrive HTML-encoded, in the grid cell and in the downloaded
                ' sheet alike.
                Assert.Contains(">Tea &amp; cake<", html)
                Assert.Contains("<td>Bring A&amp;B</td>", html)
            Next
        Finally
            ExecSQLNonQuery(DropEvents & "DELETE FROM tblPJTProjectData WHERE ProjectID = '9801' AND FieldName = 'Spec\Notes';" &
                            "DELETE FROM tblPJTTypeFieldNames WHERE ProjectType = 'GEN' AND FieldName = 'Spec\Notes'")
        End Try
    End Sub

    <Fact>
    Public Sub PagesAnswerInUtf8AndKeepTypedText()
        Dim b As New Browser(81)
        b.GetPage("/iProject/Projects/SalesListing.aspx")
        ' The page must answer with a UTF-8 charset.
        Assert.Equal("text/html; charset=utf-8", b.ContentType)
        ' Accented and CJK text typed into the filter must come back unchanged in the textbox's
        ' value.
        Assert.Contains("value=""Crème 東京""", b.PostBack("txtFilter", "Crème 東京", "btnFilter", "Filter"))
    End Sub

End Class
