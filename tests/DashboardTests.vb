' The home dashboards count and list a login's projects by band and show admins the team shortcuts.
Public Class DashboardTests

    <Fact>
    Public Sub HomeCountsAndListsOwnProjectsByBand()
        Dim b As New Browser(81)    ' sam8: 11 sales, no production
        Dim html As String = b.GetPage("/iProject/Prjhome.aspx")
        Assert.Contains("You have 11 Projects in total.", html)
        Assert.Contains("There are 11 Pending Sales.<br>These are your top 5:", html)
        Assert.Contains("You have currently no Active Projects", html)
        ' The trailing quote limits each match to a four-digit PID, so PID=9801' counts but
        ' PID=98010' does not. Five is the size of the top list.
        Assert.Equal(5, Text.RegularExpressions.Regex.Matches(html, "PJTViewer\.htm\?PID=98\d\d'").Count)
        Assert.Contains("Projects/PJTListing.aspx?Type=Productions", html)

        html = New Browser(83).GetPage("/iProject/Prjhome.aspx")    ' pat8: one in progress, one completed
        Assert.Contains("You have 2 Projects in total.", html)
        Assert.Contains("There are 1 Active Projects.", html)
        ' The in-progress project is listed and the completed one is not, although both count
        ' toward the total.
        Assert.Contains("PID=9821'", html)
        Assert.DoesNotContain("PID=9822'", html)
        Assert.Contains("You have currently no Pending Sales", html)

        ' Login 4 owns no projects, so the page carries no viewer links at all.
        html = New Browser(4).GetPage("/iProject/Prjhome.aspx")
        Assert.Contains("You have currently no Projects", html)
        Assert.DoesNotContain("PJTViewer.htm?PID=", html)

        ' The pending list takes what the pending count counts: Sales rights and a sales-person role.
        ExecSQLNonQuery("INSERT INTO tblPJTProjects (ProjectID, Title, CRoleID, Status, CreatedBy) VALUES ('T30', 'Pending, no sales role', 100, 'PRS', 1)")
        ' T30 is a pending project with rights for login 2, but its only role is a Client role.
        ExecSQLNonQuery("INSERT INTO tblPJTProjectSecurity (ProjectID, ModName, Permission, Target) VALUES ('T30', 'iProject', 4, 'c{ed}')")
        ' With no sales-person role, T30 stays out of both the count and the list; the one pending
        ' sale for login 2 remains 9001.
        ExecSQLNonQuery("INSERT INTO tblPJTProjectRoles (ProjectID, Job, RoleID, RoleType) VALUES ('T30', '', 2, 'Client')")
        Try
            For Each strPage As String In {"/iProject/Prjhome.aspx", "/iProject/Sales.aspx"}
                html = New Browser(2).GetPage(strPage)
                Assert.Contains("There are 1 Pending Sales.", html)
                Assert.Contains("PID=9001'", html)
                Assert.DoesNotContain("PID=T30'", html)
            Next
        Finally
            ' Child tables are cleared before tblPJTProjects, and the Finally runs even when an
            ' assert fails, so later tests see only seed data.
            For Each strTable As String In {"tblPJTProjectRoles", "tblPJTProjectSecurity", "tblPJTProjects"}
                ExecSQLNonQuery("DELETE FROM " & strTable & " WHERE ProjectID = 'T30'")
            Next
        End Try
    End Sub

    <Fact>
    Public Sub AdminShortcutsOnlyForPageAccess()
        ' Login 1 gets the (Admin) listing and funnel pages on both dashboards.
        Dim html As String = New Browser(1).GetPage("/iProject/Sales.aspx")
        Assert.Contains("Projects/SalesListing(Admin).aspx?Type=Sales", html)
        Assert.Contains("src=""Projects/SalesFunnel(Admin).aspx?Type=Sales""", html)
        html = New Browser(1).GetPage("/iProject/Prjhome.aspx")
        Assert.Contains("Projects/PJTListing(Admin).aspx?Type=Productions", html)
        Assert.Contains("src=""Projects/SalesFunnel(Admin).aspx?Type=Productions""", html)

        html = New Browser(81).GetPage("/iProject/Sales.aspx")
        Assert.Contains("There are 11 Pending Sales.", html)
        Assert.Contains("Projects/SalesListing.aspx?Type=Sales", html)
        Assert.Contains("src=""Projects/SalesFunnel.aspx?Type=Sales""", html)
        ' Login 81 gets the plain pages, and "(Admin)" appears nowhere in its page.
        Assert.DoesNotContain("(Admin)", html)
    End Sub

End Class
