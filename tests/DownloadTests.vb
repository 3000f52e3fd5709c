' Each listing's Excel link downloads its rows (all pages, same filter and sort) as an .xls sheet.
Imports System.Net
Imports System.Text.RegularExpressions

Public Class DownloadTests

    ' The Excel link of a listing page, as its onclick opens it.
    Private Shared Function ExcelLink(ByVal Html As String) As String
        ' The onclick is HTML-encoded, so its quotes appear as &#39;. The lazy capture stops at
        ' the closing one, and decoding turns &amp; back into &.
        Return WebUtility.HtmlDecode(Regex.Match(Html, "window\.open\(&#39;(\w+Download\.aspx\?[^#]*?)&#39;").Groups(1).Value)
    End Function

    Private Shared Function Disposition(ByVal LoginID As Integer, ByVal Path As String) As String
        ' A separate request is used because Browser keeps no response headers. The login goes as
        ' a raw Cookie header instead of a container.
        Dim req As HttpWebRequest = WebRequest.Create(Browser.BaseUrl & Path)
        req.Headers.Add("Cookie", "LoginID=" & LoginID)
        Using resp As WebResponse = req.GetResponse()
            Return resp.Headers("Content-Disposition")
        End Using
    End Function

    <Fact>
    Public Sub ListingDownloadsAsExcelSheet()
        Dim b As New Browser(81)
        b.GetPage("/iProject/Projects/SalesListing.aspx?Type=2&PJType=&Status=QTD&PS=10&PJTypeF=")
        ' Naming the sort-direction list as the event target, with " DESC" (leading space
        ' included), posts the change a browser would make.
        Dim html As String = b.PostBack("__EVENTTARGET", "ddlDgSortDir", "ddlDgSortDir", " DESC")
        Dim link As String = ExcelLink(html)
        ' The link keeps the filter and sort but drops PS, so the sheet holds every row rather
        ' than one page. The space in " DESC" is written as "+".
        Assert.Equal("SLDownload.aspx?Type=2&PJType=&Status=QTD&PJTypeF=&SortBy=P.ProjectID&SortDir=+DESC", link)

        html = b.GetPage("/iProject/Projects/" & link)
        Assert.Equal("application/vnd.ms-excel", b.ContentType)
        ' Login 81's three quoted sales appear in descending ID order.
        Assert.Equal("9803,9802,9801", String.Join(",", Regex.Matches(html, "<tr><td>(98\d\d)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value)))
        Assert.Contains("<td>Sale 9802</td>", html)
        ' The end tags must close the body, so the whole sheet arrived.
        Assert.EndsWith("</table></body></html>", html)
        ' The filename is the listing, the status, then today's date as eight digits.
        Assert.Equal("attachment; filename=SalesListing_QTD_" & Format(Now, "yyyyMMdd") & ".xls", Disposition(81, "/iProject/Projects/" & link))

        ' A sort column that is not a plain column name falls back to the project ID
        html = b.GetPage("/iProject/Projects/SLDownload.aspx?Type=2&Status=QTD&SortBy=Title%3BDROP&SortDir=+DESC")
        ' "Title;DROP" is not a plain column, yet the three rows still come back.
        Assert.Equal(3, Regex.Matches(html, "<tr><td>98\d\d</td>").Count)
        ' A status alone is enough: the type is not read then.
        Assert.Equal(3, Regex.Matches(b.GetPage("/iProject/Projects/SLDownload.aspx?Status=QTD&Type="), "<tr><td>98\d\d</td>").Count)
    End Sub

    <Fact>
    Public Sub EachListingHasItsSheet()
        Dim b As New Browser(82)
        ' Login 82 opens the team sheet filtered to login 81 with LID=81.
        Dim html As String = b.GetPage("/iProject/Projects/SLADownload.aspx?Type=2&PJType=&Status=&LID=81&PJTypeF=&SortBy=P.ProjectID&SortDir=+ASC")
        Assert.Equal(11, Regex.Matches(html, "<tr><td>98\d\d</td>").Count)
        Assert.Equal(11, Regex.Matches(html, "<td>Sam Seller \(Sales Person\)</td>").Count)
        ' 9812 is not among login 81's eleven rows.
        Assert.DoesNotContain("9812", html)

        ' With no status filter, the production sheet holds the in-progress 9821 but not the
        ' completed 9822.
        html = b.GetPage("/iProject/Projects/PLADownload.aspx?Type=3&PJType=&Status=&PJTypeF=&SortBy=P.ProjectID&SortDir=+ASC")
        Assert.Contains("<tr><td>9821</td>", html)
        Assert.Contains("Pat Producer (Project Manager)", html)
        Assert.DoesNotContain("<td>9822</td>", html)

        b = New Browser(83)
        ' Login 83's own sheet filtered to DONE holds only the completed project.
        html = b.GetPage("/iProject/Projects/PLDownload.aspx?Type=3&PJType=&Status=DONE&PJTypeF=&SortBy=P.ProjectID&SortDir=+ASC")
        Assert.Contains("<tr><td>9822</td>", html)
        Assert.Contains("Project Manager", html)
        Assert.DoesNotContain("<td>9821</td>", html)
        Assert.Equal("application/vnd.ms-excel", b.ContentType)
    End Sub

    <Fact>
    Public Sub SheetsComeWholeWithNonAsciiTitlesMixedIDsAndEachRowsOwnEvent()
        Try
            ' DG-98 "Crème 東京": a quoted sale with a manual ID; sam8 is its sales person, pat8 its project manager
            ExecSQLNonQuery(ListingTests.AddEvents & "INSERT INTO tblPJTProjects (ProjectID, Title, Status, StatusDate, CreatedBy) VALUES ('DG-98', N'Crème 東京', 'QTD', '2090-01-01', 81);" & _
                "INSERT INTO tblPJTProjectJobs (ProjectID, Job, Type) VALUES ('DG-98', '', 'GEN');" & _
                "INSERT INTO tblPJTProjectRoles (ProjectID, Job, RoleID, RoleType) VALUES ('DG-98', '', 8101, 'SalesPerson'), ('DG-98', '', 8103, 'PM')")
            Dim html As String = New Browser(81).GetPage("/iProject/Projects/SLDownload.aspx?Type=2&Status=QTD&SortBy=P.ProjectID")
            ' Sorting by ProjectID as text puts DG-98 after the numeric IDs.
            Assert.Equal("9801,9802,9803,DG-98", String.Join(",", Regex.Matches(html, "<tr><td>([^<]+)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value)))
            ' The accented letter comes out as a numeric entity while the CJK characters are
            ' written as they are.
            Assert.Contains("<td>Cr&#232;me 東京</td>", html)
            Assert.Contains("<td>Sooner<br", html)
            ' Each of the four rows, three seed sales plus DG-98, ends with its own Sales Person
            ' cell.
            Assert.Equal(4, Regex.Matches(html, "<td>Sales Person</td></tr>").Count)
            Assert.EndsWith("</table></body></html>", html)

            ' Without SortBy the sheet is still complete and still lists DG-98.
            html = New Browser(83).GetPage("/iProject/Projects/PLDownload.aspx?Type=3&Status=QTD")     ' no SortBy
            Assert.Contains("<tr><td>DG-98</td><td>Cr&#232;me 東京</td>", html)
            Assert.EndsWith("</table></body></html>", html)
        Finally
            ExecSQLNonQuery(ListingTests.DropEvents & "EXECUTE spPJT_DeleteProject 'DG-98'")
        End Try
    End Sub

End Class
