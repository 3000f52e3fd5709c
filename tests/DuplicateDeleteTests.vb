' A listing row's Duplicate copies the project (Edit right) at the first status; its Delete
' removes it (Security right). Each test makes its own project for login 84 dan8 and removes what it made.
Public Class DuplicateDeleteTests

    Private Shared Sub MakeProject(ByVal PID As String, ByVal Title As String, ByVal Targets As String)
        ' One batch makes a QTD project created by 84 with EstValue 10, a GEN main job, a budget
        ' value and sales-person role 8104. Targets is raw SQL for a VALUES list and may use @p0
        ' for the project.
        ExecSQLNonQuery("INSERT INTO tblPJTProjects (ProjectID, Title, Status, StatusDate, EstValue, CreatedBy) VALUES (@p0, @p1, 'QTD', '2090-01-01', 10, 84);" & _
            "INSERT INTO tblPJTProjectJobs (ProjectID, Job, Type) VALUES (@p0, '', 'GEN');" & _
            "INSERT INTO tblPJTProjectData (ProjectID, Job, FieldName, FieldData, CreatedBy) VALUES (@p0, '', 'Info\Budget', '$9.00', 84);" & _
            "INSERT INTO tblPJTProjectRoles (ProjectID, Job, RoleID, RoleType) VALUES (@p0, '', 8104, 'SalesPerson');" & _
            "INSERT INTO tblPJTProjectSecurity (ProjectID, ModName, Permission, Target) VALUES " & Targets, Params:={PID, Title})
    End Sub

    ''' <summary>
    ''' Projects are removed by title, so duplicates whose new IDs are not known in advance go too.
    ''' A title with no rows does nothing.
    ''' </summary>
    Private Shared Sub RemoveProjects(ByVal Title As String)
        Dim dt As DataTable = Nothing
        ExecSQLDR("SELECT ProjectID FROM tblPJTProjects WHERE Title = @p0", dt, Params:={Title})
        For Each r As DataRow In dt.Rows
            ExecSQLNonQuery("EXECUTE spPJT_DeleteProject @p0", Params:={r(0)})
        Next
    End Sub

    <Fact>
    Public Sub DuplicateCopiesTheProjectAtTheFirstStatus()
        Try
            ' The security rows include Permission 2, which is removed below to withdraw Edit, and
            ' no Permission 1, which the delete test withdraws as the Security right.
            MakeProject("98D1", "Dupe Me", "(@p0, 'iProject', 2, 'c{dan8}'), (@p0, 'iProject', 4, 'c{dan8}'), (@p0, 'Sales', 4, 'c{dan8}')")
            Dim b As New Browser(84)
            Dim html As String = b.GetPage("/iProject/Projects/SalesListing.aspx?Type=Sales")
            ' RowTarget gives "" when the row has no such control.
            Assert.Equal("", ListingTests.RowTarget(html, "98D1", "lbnDelete"))   ' no Security right, no Delete
            ' Posting only __EVENTTARGET is how a link button's click reaches the page.
            html = b.PostBack("__EVENTTARGET", ListingTests.RowTarget(html, "98D1", "lbnDuplicate"))

            ' The copy is found by its shared title, leaving out the original.
            Dim NewID As String = NZStr(ExecSQLScalar("SELECT ProjectID FROM tblPJTProjects WHERE Title = N'Dupe Me' AND ProjectID <> N'98D1'"))
            Dim strWhere As String = " WHERE ProjectID = @p0"
            Assert.Contains("PJTViewer.htm?PID=" & NewID & "'", html)
            ' The copy starts at PRS instead of QTD but keeps EstValue and the creator.
            Assert.Equal(1, Count("tblPJTProjects" & strWhere & " AND Status = 'PRS' AND EstValue = 10 AND CreatedBy = 84", NewID))
            Assert.Equal(1, Count("tblPJTProjectJobs" & strWhere & " AND Job = '' AND Type = 'GEN'", NewID))
            Assert.Equal(1, Count("tblPJTProjectData" & strWhere & " AND FieldData = '$9.00'", NewID))
            Assert.Equal(1, Count("tblPJTProjectRoles" & strWhere & " AND RoleID = 8104", NewID))
            ' All three security rows are copied.
            Assert.Equal(3, Count("tblPJTProjectSecurity" & strWhere, NewID))
            Assert.Equal(1, Count("tblPJTStatusLog" & strWhere & " AND Status = 'PRS'", NewID))
            ' Both rows appear with no Type given, the copy first.
            Assert.Equal(NewID & ",98D1", ListingTests.Rows(New Browser(84).GetPage("/iProject/Projects/SalesListing.aspx")))   ' still a sale

            ' The Edit right is withdrawn while the page is open: the duplicate is refused
            ExecSQLNonQuery("DELETE FROM tblPJTProjectSecurity WHERE ProjectID = N'98D1' AND Permission = 2")
            ' The target is read from the page the first duplicate returned. The server checks the
            ' right again, whatever that page still shows.
            html = b.PostBack("__EVENTTARGET", ListingTests.RowTarget(html, "98D1", "lbnDuplicate"))
            Assert.Contains("You do not have sufficient permission to duplicate this project.", html)
            ' Two rows remain, the original and the first copy, so the refused duplicate made
            ' nothing.
            Assert.Equal(2, Count("tblPJTProjects WHERE Title = N'Dupe Me'"))
        Finally
            RemoveProjects("Dupe Me")
        End Try
    End Sub

    <Fact>
    Public Sub DeleteNeedsTheSecurityRight()
        Try
            ' The t{PJTAdmin} rows let the admin delete it later. The c{dan8} Permission 1 row
            ' gives the Delete link.
            MakeProject("98E1", "Drop Me", "(@p0, 'iProject', 1, 'c{dan8}'), (@p0, 'iProject', 4, 'c{dan8}'), (@p0, 'Sales', 4, 'c{dan8}'), " & _
                        "(@p0, 'iProject', 1, 't{PJTAdmin}'), (@p0, 'Sales', 4, 't{PJTAdmin}')")
            Dim b As New Browser(84)
            Dim html As String = b.GetPage("/iProject/Projects/SalesListing.aspx?Type=Sales")
            Dim target As String = ListingTests.RowTarget(html, "98E1", "lbnDelete")
            Assert.NotEqual("", target)
            ' Permission 1 is removed after the link was rendered, so the server must refuse the
            ' click.
            ExecSQLNonQuery("DELETE FROM tblPJTProjectSecurity WHERE ProjectID = N'98E1' AND Permission = 1 AND Target = N'c{dan8}'")
            html = b.PostBack("__EVENTTARGET", target)
            Assert.Contains("You do not have sufficient permission to delete the record.", html)
            Assert.Equal(1, Count("tblPJTProjects WHERE ProjectID = N'98E1'"))

            Dim strLog As String = "tblSecAuditLog WHERE LoginID = 1 AND TableName = 'tblPJTProjects' AND RecKey = '98E1' AND Action = 'Delete'"
            ' Counting before and after keeps earlier audit rows for 98E1 from affecting the
            ' check.
            Dim Logged As Integer = Count(strLog)
            b = New Browser(1)      ' the admin deletes it from the team listing, filtered to dan8
            html = b.GetPage("/iProject/Projects/SalesListing(Admin).aspx?Type=Sales&LID=84")
            ' Only 98E1 matches that filter.
            Assert.Equal("98E1", ListingTests.Rows(html))
            html = b.PostBack("__EVENTTARGET", ListingTests.RowTarget(html, "98E1", "lbnDelete"))
            Assert.Contains("No projects found.", html)
            Assert.Equal(0, Count("tblPJTProjects WHERE ProjectID = N'98E1'"))
            Assert.Equal(0, Count("tblPJTProjectRoles WHERE ProjectID = N'98E1'"))
            ' The admin's delete adds exactly one audit row.
            Assert.Equal(Logged + 1, Count(strLog))
        Finally
            RemoveProjects("Drop Me")
        End Try
    End Sub

End Class
