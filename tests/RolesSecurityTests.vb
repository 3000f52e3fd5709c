' A project's people, its security targets and the security templates. Project 9402 and
' template A11:Tours are put back to their fixture state first, as these pages change them.
Imports System.Text.RegularExpressions

''' <summary>
''' The tests post to the roles, project security and template security pages, mostly as login 41,
''' which may change them, and check refusals for logins 2 and 3. Each test first rewrites the
''' fixture rows it depends on, since the pages and other runs change them. Security tests post
''' target text boxes by their nested grid names (module row, then permission row) and check how
''' each level's stored target takes the targets of the levels above it. Templates made by a test
''' are deleted at its end.
''' </summary>
Public Class RolesSecurityTests

    ''' <summary>
    ''' Ends in "AND " so each use appends one more condition.
    ''' </summary>
    Private Const Sec9402 As String = "tblPJTProjectSecurity WHERE ProjectID = '9402' AND "

    ' The postback target of the row command Command of the grid row that shows Text.
    Private Function RowCommand(ByVal Html As String, ByVal Text As String, ByVal Command As String) As String
        ' Finds the grid cell whose text is Text, takes its id such as "dgRoles_ctl03", turns it
        ' into "dgRoles$ctl03" and appends "$lbnRemove" or the like; Text goes into the pattern
        ' unescaped, and a missing row gives just "$" plus Command.
        Return Regex.Match(Html, "id=""(dgRoles_ctl\d+)_rlbCP""[^>]*>" & Text & "<").Groups(1).Value.Replace("_", "$") & "$" & Command
    End Function

    <Fact>
    Public Sub PeopleAreAddedMadePrimaryAndRemoved()
        ' Resets 9402 to one person, Mary Lim, who is also the primary contact.
        ExecSQLNonQuery("DELETE FROM tblPJTProjectRoles WHERE ProjectID = '9402'")
        ExecSQLNonQuery("INSERT INTO tblPJTProjectRoles (ProjectID, Job, RoleID, RoleType) VALUES (N'9402', N'', 4110, N'Client')")
        ExecSQLNonQuery("UPDATE tblPJTProjects SET Client = N'Lim Holdings', CRoleID = 4110 WHERE ProjectID = '9402'")
        Dim b As New Browser(41)
        b.GetPage("/iProject/Projects/PJTRoles.aspx?PID=9402")
        Assert.Contains("(primary contact)", b.Html)

        ' Adding with no person chosen is refused.
        b.PostBack("__EVENTTARGET", "btnNewClient")
        Assert.Contains("You have not selected a person.", b.Html)

        ' The person typed by name resolves to role 4112 and is added with the chosen role type.
        b.PostBack("__EVENTTARGET", "btnNewClient", "txtRoleID$txt", "Sam Ong", "ddlRoleType", "PM")
        Assert.Equal(1, Count("tblPJTProjectRoles WHERE ProjectID = '9402' AND RoleID = 4112 AND RoleType = 'PM'"))
        Assert.Contains(">Sam Ong<", b.Html)

        ' Making Sam primary sets both the contact role and the client name on the project.
        b.PostBack("__EVENTTARGET", RowCommand(b.Html, "Sam Ong", "lbnSetPrimary"))
        Assert.Equal(1, Count("tblPJTProjects WHERE ProjectID = '9402' AND CRoleID = 4112 AND Client = 'Sam Ong'"))

        b.PostBack("__EVENTTARGET", RowCommand(b.Html, "Sam Ong", "lbnRemove"))
        ' Sam is now the primary contact, and the Remove leaves the row in place.
        Assert.Equal(1, Count("tblPJTProjectRoles WHERE ProjectID = '9402' AND RoleID = 4112"))
        ' Mary is no longer primary, so her Remove takes effect.
        b.PostBack("__EVENTTARGET", RowCommand(b.Html, "Mary Lim", "lbnRemove"))
        Assert.Equal(0, Count("tblPJTProjectRoles WHERE ProjectID = '9402' AND RoleID = 4110"))
        Assert.DoesNotContain(">Mary Lim<", b.Html)
    End Sub

    ' Adding a person and setting the primary contact need Edit rights.
    <Fact>
    Public Sub ViewerCannotChangeThePeople()
        Dim b As New Browser(3)
        b.GetPage("/iProject/Projects/PJTRoles.aspx?PID=9001")
        b.PostBack("__EVENTTARGET", "btnNewClient", "txtRoleID$txt", "Sam Ong", "ddlRoleType", "PM")
        Assert.Contains("You do not have sufficient permission to add another role to the record.", b.Html)
        Assert.Equal(0, Count("tblPJTProjectRoles WHERE ProjectID = '9001' AND RoleID = 4112"))
        ' The row command is read from the page the viewer was given.
        b.PostBack("__EVENTTARGET", RowCommand(b.Html, "Ed Editor", "lbnSetPrimary"))
        Assert.Contains("You do not have sufficient permission to edit the record.", b.Html)
        ' The primary contact of 9001 stays role 100.
        Assert.Equal(1, Count("tblPJTProjects WHERE ProjectID = '9001' AND CRoleID = 100"))
    End Sub

    <Fact>
    Public Sub ModuleSecurityIsSavedEachLevelWithTheOneAbove()
        ' Rows stored View first are still shown and saved in permission order.
        ExecSQLNonQuery("DELETE FROM " & Sec9402 & "ModName = 'iProject'")
        ExecSQLNonQuery("INSERT INTO tblPJTProjectSecurity (ProjectID, ModName, Permission) VALUES ('9402', 'iProject', 4), ('9402', 'iProject', 2), ('9402', 'iProject', 1)")
        ExecSQLNonQuery("UPDATE tblPJTProjectSecurity SET Target = N'c{tc4}' WHERE ProjectID = '9402'")
        Dim b As New Browser(41)
        b.GetPage("/iProject/Projects/PJTSecurity.aspx?PID=9402")
        Assert.Contains("value=""Update Project Security""", b.Html)
        Assert.Contains("value=""Update Sales Security""", b.Html)

        ' In module row ctl02, the iProject rows, permission rows ctl02 and ctl03 are levels 2 and
        ' 4 here; the Sales row's target is changed too, but only the project button is clicked.
        b.PostBack("dgProjectSec$ctl02$dgModPermission$ctl02$txtTarget", "c{tc4};c{ed}", "dgProjectSec$ctl02$dgModPermission$ctl03$txtTarget", "c{vw}",
                   "dgProjectSec$ctl01$dgModPermission$ctl03$txtTarget", "c{guest}", "dgProjectSec$ctl02$dgModPermission$ctl00$btnUpdate", "Update Project Security")
        Assert.Contains("alert('Project Security Settings Update Successfully')", b.Html)
        Assert.Equal(1, Count(Sec9402 & "ModName = 'iProject' AND Permission = 2 AND Target = 'c{tc4};c{ed}'"))
        ' View stores its own target followed by the Edit target above it: "c{vw}" plus
        ' "c{tc4};c{ed}".
        Assert.Equal(1, Count(Sec9402 & "ModName = 'iProject' AND Permission = 4 AND Target = 'c{vw};c{tc4};c{ed}'"))
        ' The Sales edit is not saved, so all three Sales rows keep c{tc4}.
        Assert.Equal(3, Count(Sec9402 & "ModName = 'Sales' AND Target = 'c{tc4}'"))

        ' Login 2 gets the page with no update buttons.
        Assert.DoesNotContain("btnUpdate", New Browser(2).GetPage("/iProject/Projects/PJTSecurity.aspx?PID=9402"))
    End Sub

    ' "Update all" saves every module's rows.
    <Fact>
    Public Sub UpdateAllSavesEveryModule()
        ExecSQLNonQuery("UPDATE tblPJTProjectSecurity SET Target = N'c{tc4}' WHERE ProjectID = '9402'")
        Dim b As New Browser(41)
        b.GetPage("/iProject/Projects/PJTSecurity.aspx?PID=9402")
        ' Changes in both modules are posted with the single "Update all" button.
        b.PostBack("dgProjectSec$ctl01$dgModPermission$ctl03$txtTarget", "c{guest}", "dgProjectSec$ctl02$dgModPermission$ctl03$txtTarget", "c{vw}",
                   "dgProjectSec$ctl03$btnAllUpdate", "Update all")
        Assert.Contains("alert('All Settings Update Successfully')", b.Html)
        ' Sales View becomes "c{guest}" plus the level above, "c{tc4}".
        Assert.Equal(1, Count(Sec9402 & "ModName = 'Sales' AND Permission = 4 AND Target = 'c{guest};c{tc4}'"))
        Assert.Equal(1, Count(Sec9402 & "ModName = 'iProject' AND Permission = 4 AND Target = 'c{vw};c{tc4}'"))
    End Sub

    <Fact>
    Public Sub TemplateIsSavedAndSavedAs()
        ' Clears the copy a previous run may have left, and resets the source template.
        ExecSQLNonQuery("DELETE FROM tblPJTTemplateSecurity WHERE TemplateID = 'A11:Tours2'")
        ExecSQLNonQuery("UPDATE tblPJTTemplateSecurity SET Target = N'c{tc4}' WHERE TemplateID = 'A11:Tours'")
        Dim b As New Browser(41)
        b.GetPage("/iProject/Projects/TemplateSecurity.aspx")
        ' A11:Tours is the template selected when the page opens.
        Assert.Contains("<option selected=""selected"" value=""A11:Tours"">", b.Html)

        b.PostBack("__EVENTTARGET", "btnSaveTemplate", "dgProjectSec$ctl02$dgModPermission$ctl02$txtTarget", "c{tc4};c{ed}")
        Assert.Contains("alert('A11:Tours Saved Successfully')", b.Html)
        ' The posted level and the View level below it both end up with "c{tc4};c{ed}".
        Assert.Equal(2, Count("tblPJTTemplateSecurity WHERE TemplateID = 'A11:Tours' AND Permission IN (3, 4) AND Target = 'c{tc4};c{ed}'"))

        b.PostBack("__EVENTTARGET", "btnSaveAsTemplate", "hNewTemplateName", "A11:Tours-and-Cruises")
        ' "A11:Tours-and-Cruises" is 21 characters, one over the limit.
        Assert.Contains("TemplateID can only be 20 characters long.", b.Html)

        b.PostBack("__EVENTTARGET", "btnSaveAsTemplate", "hNewTemplateName", "A11:Tours2")
        Assert.Contains("alert('A11:Tours2 Saved Successfully')", b.Html)
        ' After Save As, the new template becomes the selected one.
        Assert.Contains("<option selected=""selected"" value=""A11:Tours2"">", b.Html)
        Assert.DoesNotContain("TemplateID can only be", b.Html)
        ' All four permission rows are copied to the new template.
        Assert.Equal(4, Count("tblPJTTemplateSecurity WHERE TemplateID = 'A11:Tours2' AND Target LIKE '%c{tc4}%'"))
        ExecSQLNonQuery("DELETE FROM tblPJTTemplateSecurity WHERE TemplateID = 'A11:Tours2'")
    End Sub

    ' Choosing another template shows its own targets, and Save writes them back to it, each to its permission.
    <Fact>
    Public Sub ChosenTemplateShowsAndSavesItsOwnTargets()
        ExecSQLNonQuery("DELETE FROM tblPJTTemplateSecurity WHERE TemplateID = 'A17:Cruise'")
        ' Each level gets a different target, so how they join is visible.
        ExecSQLNonQuery("INSERT INTO tblPJTTemplateSecurity (TemplateID, ModName, Permission, Target) VALUES ('A17:Cruise', 'iProject', 4, 'c{no}'), " &
                        "('A17:Cruise', 'iProject', 3, 'c{vw}'), ('A17:Cruise', 'iProject', 2, 'c{ed}'), ('A17:Cruise', 'iProject', 1, 'c{tc4}')")
        Dim b As New Browser(41)
        b.GetPage("/iProject/Projects/TemplateSecurity.aspx")
        ' Choosing the template by postback loads its own targets into the grid.
        b.PostBack("__EVENTTARGET", "ddlSecTemplate", "ddlSecTemplate", "A17:Cruise")
        Assert.Contains("value=""c{no}""", b.Html)

        ' Saved with no edits, the shown targets are written back.
        b.PostBack("__EVENTTARGET", "btnSaveTemplate")
        Assert.Contains("alert('A17:Cruise Saved Successfully')", b.Html)
        Assert.Equal(1, Count("tblPJTTemplateSecurity WHERE TemplateID = 'A17:Cruise' AND Permission = 1 AND Target = 'c{tc4}'"))
        ' Level 1 keeps its own target, while level 4 gathers its own and then levels 3, 2 and 1
        ' in that order.
        Assert.Equal(1, Count("tblPJTTemplateSecurity WHERE TemplateID = 'A17:Cruise' AND Permission = 4 AND Target = 'c{no};c{vw};c{ed};c{tc4}'"))
        ExecSQLNonQuery("DELETE FROM tblPJTTemplateSecurity WHERE TemplateID = 'A17:Cruise'")
    End Sub

    ' Without Security on the template the grid is read-only and there is nothing to save with.
    <Fact>
    Public Sub TemplateIsLockedWithoutSecurityOnIt()
        Dim strHtml As String = New Browser(2).GetPage("/iProject/Projects/TemplateSecurity.aspx")
        ' Login 2's targets are rendered read-only.
        Assert.Contains("value=""c{tc4}"" readonly=""ReadOnly""", strHtml)
        Assert.DoesNotContain("btnSaveTemplate", strHtml)
        Assert.DoesNotContain("btnSaveAsTemplate", strHtml)
    End Sub

End Class
