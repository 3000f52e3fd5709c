' The status funnels draw one bar per status of the band, own or a chosen staff member's, each
' bar opening its listing.
Imports System.Text.RegularExpressions

''' <summary>
''' Checks the status funnel pages through rendered HTML. A bar's width is its count over the
''' largest count times 95, plus 5. So the largest bar is 100% and an empty status still draws at
''' 5%.
''' </summary>
Public Class FunnelTests

    ' "width% count" of the bar whose link opens status Status.
    Friend Shared Function Bar(ByVal Html As String, ByVal Status As String) As String
        ' Status is put into the pattern as it stands, so it must contain no regex metacharacters.
        ' The two groups capture the width figure and the count inside the bar's div, which
        ' follows the link carrying Status=.
        Dim m As Match = Regex.Match(Html, "Status=" & Status & "[^>]*><div style=""Width:([\d.]+)%;"">(\d+)</div>")
        ' If no bar matches, both groups are empty and the result is "% ". The assert then fails
        ' on a visible value instead of throwing.
        Return m.Groups(1).Value & "% " & m.Groups(2).Value
    End Function

    <Fact>
    Public Sub OwnFunnelBarsPerStatusOpenTheListing()
        ' Login 81's own sales funnel shows 8 prospects and 3 quoted, so PRS is the widest bar at
        ' 8/8*95+5 = 100.
        Dim b As New Browser(81)
        Dim html As String = b.GetPage("/iProject/Projects/SalesFunnel.aspx?Type=Sales")
        Assert.Equal("100% 8", Bar(html, "PRS"))
        Assert.Equal("40.625% 3", Bar(html, "QTD"))   ' 3 / 8 * 95 + 5
        Assert.Contains("window.open('SalesListing.aspx?Type=2&PJType=&PJTypeF=&Status=QTD','_parent')", html)
        ' The sales funnel draws only sales-band statuses, so no production status appears in any
        ' link.
        Assert.DoesNotContain("Status=WIP", html)

        ' Posting the type dropdown as EVT narrows the counts to one quoted project. PRS drops to
        ' 0 and keeps the 5% floor (0/1*95+5). The listing links then carry PJType=EVT.
        html = b.PostBack("__EVENTTARGET", "ddlProjectType", "ddlProjectType", "EVT")
        Assert.Equal("100% 1", Bar(html, "QTD"))
        Assert.Equal("5% 0", Bar(html, "PRS"))
        Assert.Contains("SalesListing.aspx?Type=2&PJType=EVT&PJTypeF=&Status=QTD", html)

        ' Login 83's production funnel links to PJTListing with Type=3 and shows no sales status.
        html = New Browser(83).GetPage("/iProject/Projects/SalesFunnel.aspx?Type=Productions")
        Assert.Equal("100% 1", Bar(html, "WIP"))
        Assert.Contains("window.open('PJTListing.aspx?Type=3&PJType=&PJTypeF=&Status=WIP','_parent')", html)
        Assert.DoesNotContain("Status=QTD", html)
    End Sub

    <Fact>
    Public Sub TeamFunnelCountsWhatTheLoginMaySeeForTheChosenStaff()
        Dim b As New Browser(82)    ' tess8 views sam8's sales and holds 9812 herself
        Dim html As String = b.GetPage("/iProject/Projects/SalesFunnel(Admin).aspx?Type=Sales")
        Assert.Contains("Sales Person", html)
        ' Only the count is compared, since each width depends on whichever status is largest.
        Assert.Equal("4", Bar(html, "QTD").Split(" "c)(1))
        Assert.Equal("8", Bar(html, "PRS").Split(" "c)(1))

        ' Choosing staff 81 gives the same bars as that login's own funnel. The links add LID=81
        ' so the listing keeps the chosen staff member.
        html = b.PostBack("__EVENTTARGET", "ddlStaffs", "ddlStaffs", "81")
        Assert.Equal("40.625% 3", Bar(html, "QTD"))
        Assert.Contains("SalesListing(Admin).aspx?Type=2&PJType=&PJTypeF=&Status=QTD&LID=81", html)
        html = b.PostBack("__EVENTTARGET", "ddlStaffs", "ddlStaffs", "82")
        ' Login 82's own band holds one quoted project and no prospect. Added to the 3 quoted of
        ' login 81, this gives the team total of 4 checked earlier.
        Assert.Equal("100% 1", Bar(html, "QTD"))
        Assert.Equal("5% 0", Bar(html, "PRS"))

        html = b.GetPage("/iProject/Projects/SalesFunnel(Admin).aspx?Type=Productions")
        Assert.Contains("Staffs", html)
        Assert.Contains(">Pat Producer</option>", html)
        Assert.Equal("100% 1", Bar(html, "WIP"))
        Assert.Contains("PJTListing(Admin).aspx?Type=3", html)
    End Sub

    <Fact>
    Public Sub FunnelsCountAProjectOnceThoughTheLoginHoldsTwoRolesOnIt()
        ' Try/Finally removes the extra role rows even when an assert fails, so later tests see
        ' the usual counts.
        Try
            ' sam8's second (company) role is sales person on prospect 9804 too
            ExecSQLNonQuery("INSERT INTO tblCtcRoles (RoleID, PersonID, Organisation, Email1) VALUES (8105, 8101, 'Seller Co', 'sales@seller.test');" & _
                "INSERT INTO tblPJTProjectRoles (ProjectID, Job, RoleID, RoleType) VALUES ('9804', '', 8105, 'SalesPerson')")
            ' With a second SalesPerson role on one prospect, the counts must stay 8 and 3 in both
            ' the own funnel and the team funnel.
            Dim html As String = New Browser(81).GetPage("/iProject/Projects/SalesFunnel.aspx?Type=Sales")
            Assert.Equal("100% 8", Bar(html, "PRS"))
            Assert.Equal("40.625% 3", Bar(html, "QTD"))
            Dim b As New Browser(82)
            b.GetPage("/iProject/Projects/SalesFunnel(Admin).aspx?Type=Sales")
            html = b.PostBack("__EVENTTARGET", "ddlStaffs", "ddlStaffs", "81")
            Assert.Equal("100% 8", Bar(html, "PRS"))
            Assert.Equal("40.625% 3", Bar(html, "QTD"))
        Finally
            ' Both inserted rows share RoleID 8105, so this single key cleans them up.
            ExecSQLNonQuery("DELETE FROM tblPJTProjectRoles WHERE RoleID = 8105; DELETE FROM tblCtcRoles WHERE RoleID = 8105")
        End Try
    End Sub

End Class
