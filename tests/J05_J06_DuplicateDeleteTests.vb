' Issue 8, J05 and J06: a listing row's Duplicate copies the project (Edit right) at the first status; its Delete
' removes it (Security right). Each test makes its own project for login 84 dan8 and removes what it made.
Public Class J05_J06_DuplicateDeleteTests

    Private Shared Sub MakeProject(ByVal PID As String, ByVal Title As String, ByVal Targets As String)
        ExecSQLNonQuery("INSERT INTO tblPJTProjects (ProjectID, Title, Status, StatusDate, EstValue, CreatedBy) VALUES (" & SQLQuotes(PID) & ", " & SQLQuotes(Title) & ", 'QTD', '2090-01-01', 10, 84);" & _
            "INSERT INTO tblPJTProjectJobs (ProjectID, Job, Type) VALUES (" & SQLQuotes(PID) & ", '', 'GEN');" & _
            "INSERT INTO tblPJTProjectData (ProjectID, Job, FieldName, FieldData, CreatedBy) VALUES (" & SQLQuotes(PID) & ", '', 'Info\Budget', '$9.00', 84);" & _
            "INSERT INTO tblPJTProjectRoles (ProjectID, Job, RoleID, RoleType) VALUES (" & SQLQuotes(PID) & ", '', 8104, 'SalesPerson');" & _
            "INSERT INTO tblPJTProjectSecurity (ProjectID, ModName, Permission, Target) VALUES " & Targets.Replace("@", SQLQuotes(PID)))
    End Sub

    Private Shared Sub RemoveProjects(ByVal Title As String)
        Dim dt As DataTable = Nothing
        ExecSQLDR("SELECT ProjectID FROM tblPJTProjects WHERE Title = " & SQLQuotes(Title), dt)
        For Each r As DataRow In dt.Rows
            ExecSQLNonQuery("EXECUTE spPJT_DeleteProject " & SQLQuotes(r(0)))
        Next
    End Sub

    <Fact>
    Public Sub DuplicateCopiesTheProjectAtTheFirstStatus()
        Try
            MakeProject("98D1", "Dupe Me", "(@, 'iProject', 2, 'c{dan8}'), (@, 'iProject', 4, 'c{dan8}'), (@, 'Sales', 4, 'c{dan8}')")
            Dim b As New Browser(84)
            Dim html As String = b.GetPage("/iProject/Projects/SalesListing.aspx?Type=Sales")
            Assert.Equal("", J03_ListingTests.RowTarget(html, "98D1", "lbnDelete"))   ' no Security right, no Delete
            html = b.PostBack("__EVENTTARGET", J03_ListingTests.RowTarget(html, "98D1", "lbnDuplicate"))

            Dim NewID As String = NZStr(ExecSQLScalar("SELECT ProjectID FROM tblPJTProjects WHERE Title = N'Dupe Me' AND ProjectID <> N'98D1'"))
            Dim strWhere As String = " WHERE ProjectID = " & SQLQuotes(NewID)
            Assert.Contains("PJTViewer.htm?PID=" & NewID & "'", html)
            Assert.Equal(1, Count("tblPJTProjects" & strWhere & " AND Status = 'PRS' AND EstValue = 10 AND CreatedBy = 84"))
            Assert.Equal(1, Count("tblPJTProjectJobs" & strWhere & " AND Job = '' AND Type = 'GEN'"))
            Assert.Equal(1, Count("tblPJTProjectData" & strWhere & " AND FieldData = '$9.00'"))
            Assert.Equal(1, Count("tblPJTProjectRoles" & strWhere & " AND RoleID = 8104"))
            Assert.Equal(3, Count("tblPJTProjectSecurity" & strWhere))
            Assert.Equal(1, Count("tblPJTStatusLog" & strWhere & " AND Status = 'PRS'"))
            Assert.Equal(NewID & ",98D1", J03_ListingTests.Rows(New Browser(84).GetPage("/iProject/Projects/SalesListing.aspx")))   ' still a sale

            ' The Edit right is withdrawn while the page is open: the duplicate is refused
            ExecSQLNonQuery("DELETE FROM tblPJTProjectSecurity WHERE ProjectID = N'98D1' AND Permission = 2")
            html = b.PostBack("__EVENTTARGET", J03_ListingTests.RowTarget(html, "98D1", "lbnDuplicate"))
            Assert.Contains("You do not have sufficient permission to duplicate this project.", html)
            Assert.Equal(2, Count("tblPJTProjects WHERE Title = N'Dupe Me'"))
        Finally
            RemoveProjects("Dupe Me")
        End Try
    End Sub

    <Fact>
    Public Sub DeleteNeedsTheSecurityRight()
        Try
            MakeProject("98E1", "Drop Me", "(@, 'iProject', 1, 'c{dan8}'), (@, 'iProject', 4, 'c{dan8}'), (@, 'Sales', 4, 'c{dan8}'), " & _
                        "(@, 'iProject', 1, 't{PJTAdmin}'), (@, 'Sales', 4, 't{PJTAdmin}')")
            Dim b As New Browser(84)
            Dim html As String = b.GetPage("/iProject/Projects/SalesListing.aspx?Type=Sales")
            Dim target As String = J03_ListingTests.RowTarget(html, "98E1", "lbnDelete")
            Assert.NotEqual("", target)
            ExecSQLNonQuery("DELETE FROM tblPJTProjectSecurity WHERE ProjectID = N'98E1' AND Permission = 1 AND Target = N'c{dan8}'")
            html = b.PostBack("__EVENTTARGET", target)
            Assert.Contains("You do not have sufficient permission to delete the record.", html)
            Assert.Equal(1, Count("tblPJTProjects WHERE ProjectID = N'98E1'"))

            Dim strLog As String = "tblSecAuditLog WHERE LoginID = 1 AND TableName = 'tblPJTProjects' AND RecKey = '98E1' AND Action = 'Delete'"
            Dim Logged As Integer = Count(strLog)
            b = New Browser(1)      ' the admin deletes it from the team listing, filtered to dan8
            html = b.GetPage("/iProject/Projects/SalesListing(Admin).aspx?Type=Sales&LID=84")
            Assert.Equal("98E1", J03_ListingTests.Rows(html))
            html = b.PostBack("__EVENTTARGET", J03_ListingTests.RowTarget(html, "98E1", "lbnDelete"))
            Assert.Contains("No projects found.", html)
            Assert.Equal(0, Count("tblPJTProjects WHERE ProjectID = N'98E1'"))
            Assert.Equal(0, Count("tblPJTProjectRoles WHERE ProjectID = N'98E1'"))
            Assert.Equal(Logged + 1, Count(strLog))
        Finally
            RemoveProjects("Drop Me")
        End Try
    End Sub

End Class
