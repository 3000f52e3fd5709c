' iProject.vb's public calls as another module makes them (in-process, through App.config's ConnStr),
' and through the site's pages where a call needs the signed-in login; GetStrWhere's matching modes.
' In-process there is no signed-in login (Mono can't fake one), so calls that check the current login's right are
' refused here; where no page of the site makes such a call (CreateJob, DeleteJob, SetStatusCurrent, DeleteStatus),
' the body behind the check is run by reflection against the same rows.
Imports System.Reflection

''' <summary>
''' Calls the module's public members directly, checking return codes, the accumulated strError text
''' and the resulting rows. Pages are used where the signed-in login matters.
''' </summary>
Public Class ModuleCallTests

    ' Runs a Private member of the module iProject; Args keeps ByRef results.
    Private Shared Function CallPrivate(ByVal Name As String, ByVal Args() As Object) As Object
        ' Invoke writes ByRef parameters back into Args, which is how the tests read the error
        ' text from args(2) or args(3).
        Return GetType(iProject).GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Args)
    End Function

    <Fact>
    Public Sub InitModuleRestoresMissingFileSettingsOnce()
        ' This prefix is completed with a condition for each config key.
        Const Cfg As String = "tblPJTLookup WHERE LookupCat = 'PJTConfig' AND "
        Try
            ' Removing every PJTConfig row makes InitModule recreate the defaults.
            ExecSQLNonQuery("DELETE FROM tblPJTLookup WHERE LookupCat = 'PJTConfig'")
            Dim strError As String = ""
            Assert.True(iProject.InitModule(strError))
            ' A second call must not add the rows again, so each count stays 1.
            Assert.True(iProject.InitModule(strError))
            Assert.Equal("", strError)
            Assert.Equal(1, Count(Cfg & "LookupKey = 'PJTDir' AND Description = '\Projects'"))
            Assert.Equal(1, Count(Cfg & "LookupKey = 'PJTDirRootID' AND Description = '1'"))
        Finally
            ' The Finally restores each default only if it is absent, so a failed run still leaves
            ' the config in place.
            ExecSQLNonQuery("IF NOT EXISTS (SELECT 1 FROM " & Cfg & "LookupKey = 'PJTDir') INSERT INTO tblPJTLookup (LookupCat, LookupKey, Description) VALUES ('PJTConfig', 'PJTDir', '\Projects')")
            ExecSQLNonQuery("IF NOT EXISTS (SELECT 1 FROM " & Cfg & "LookupKey = 'PJTDirRootID') INSERT INTO tblPJTLookup (LookupCat, LookupKey, Description) VALUES ('PJTConfig', 'PJTDirRootID', '1')")
        End Try
    End Sub

    <Fact>
    Public Sub RightsOfAGivenLoginComeFromItsTagsAndTheAdminRole()
        ' Field rights differ by login: 2 may edit the budget field, 3 may not.
        Assert.True(iProject.HaveFieldPermission("Info\Budget", 2, iProject.Permission.Edit))
        Assert.False(iProject.HaveFieldPermission("Info\Budget", 3, iProject.Permission.Edit))
        ' This template security row, tied to tag Pick12, gives login PK View but not Edit, and
        ' gives login 2 nothing.
        ExecSQLNonQuery("INSERT INTO tblPJTProjectSecurity (ProjectID, ModName, Permission, Target, TagName) VALUES ('Tmpl:T12', 'iProject', 4, 't{Pick12}', 'Pick12')")
        Try
            Assert.True(iProject.HaveTemplatePermission("Tmpl:T12", PK, iProject.Permission.View))
            Assert.False(iProject.HaveTemplatePermission("Tmpl:T12", PK, iProject.Permission.Edit))
            Assert.False(iProject.HaveTemplatePermission("Tmpl:T12", 2, iProject.Permission.View))
        Finally
            ExecSQLNonQuery("DELETE FROM tblPJTProjectSecurity WHERE ProjectID = 'Tmpl:T12'")
        End Try
        ' The admin fallback is the given login's, not the (absent) current one's.
        Assert.True(iProject.HavePermission("9002", 1, iProject.Permission.Security))
        Assert.True(iProject.HaveFieldPermission("Info\Budget", 1, iProject.Permission.Edit))
        Assert.False(iProject.IsProjectAdmin(PK))
        ' A page checking the signed-in login: Edit on PJTStatus.
        Assert.Contains("You do not have permission to access this page for ProjectID 9001", New Browser(3).GetPage("/iProject/Projects/PJTStatus.aspx?PID=9001"))
        Assert.DoesNotContain("You do not have permission", New Browser(2).GetPage("/iProject/Projects/PJTStatus.aspx?PID=9001"))
    End Sub

    <Fact>
    Public Sub ProjectReadsNeedTheViewRight()
        Dim strError As String = ""
        ' With no signed-in login in-process, the View check fails, and the role read returns
        ' Nothing.
        Assert.Null(iProject.GetProjectRoles2("9001", "iProject", strError))
        Assert.Equal("", iProject.GetProjectRolesRoleType("9001", "iProject", 2, strError))
        iProject.GetProjectData("9001", Nothing, strError)
        iProject.GetJobDetails("9001", "", "iProject", Nothing, Nothing, strError)
        ' The four refusals append to one strError in call order. The job read uses <li> around
        ' its first message and adds a job-specific one.
        Assert.Equal("You do not have sufficient permission to view the record.<br>You do not have sufficient permission to view the record.<br>" &
                     "<li>You do not have sufficient permission to view the record.</li>You do not have sufficient permission to view the job for the record.<br>", strError)
        ' The role-type key table needs no project right.
        Dim dt As DataTable = iProject.GetOverviewRoleTypeKey()
        Assert.Equal("Contact", dt.Select("RoleTypeKey = 'Client'")(0)("PickerType"))
        ' GetProjectJobRoles through PJTRoles.aspx: the roles with their type names, only with the View right.
        Dim strHtml As String = New Browser(2).GetPage("/iProject/Projects/PJTRoles.aspx?PID=9001")
        Assert.Contains(">Ed Editor</a>", strHtml)
        Assert.Contains("<td>Sales Person</td>", strHtml)
        ' Login 4 lacks View, so the roles page shows no role names.
        Assert.DoesNotContain(">Ed Editor</a>", New Browser(4).GetPage("/iProject/Projects/PJTRoles.aspx?PID=9001"))
    End Sub

    <Fact>
    Public Sub SubJobCallsNeedEditAndGuardTheirRows()
        MakeProjects()
        Try
            Dim strError As String = ""
            ' Creating a job in-process is refused with 0 and a message, and no row is written.
            Assert.Equal(0, iProject.CreateJob("T12A", "J1", "GEN", strError))
            Assert.Equal("You do not have sufficient permission to create a job for the record.<br>", strError)
            Assert.Equal(0, Count("tblPJTProjectJobs WHERE ProjectID = 'T12A' AND Job = 'J1'"))

            ' The last element is the ByRef error slot, refilled for each call.
            Dim args() As Object = {"T12A", "J1", "GEN", ""}
            Assert.Equal(1, CallPrivate("_CreateJob", args))
            Assert.Equal(1, Count("tblPJTProjectJobs WHERE ProjectID = 'T12A' AND Job = 'J1' AND Type = 'GEN'"))
            args = {"T12A", "J1", "GEN", ""}
            ' A second create of the same job returns -1.
            Assert.Equal(-1, CallPrivate("_CreateJob", args))
            Assert.Equal("Error: Project does not exist, Project type does not exist or Job already exists.", args(3))
            ExecSQLNonQuery("INSERT INTO tblPJTProjectRoles (ProjectID, Job, RoleID, RoleType) VALUES ('T12A', 'J1', 1201, 'PM')")
            args = {"T12A", "J1", ""}
            ' A role still attached to J1 blocks deletion with -1.
            Assert.Equal(-1, CallPrivate("_DeleteJob", args))
            Assert.Equal("This job cannot be deleted now as there are roles still attached. Please remove all roles to delete.", args(2))
            ExecSQLNonQuery("DELETE FROM tblPJTProjectRoles WHERE ProjectID = 'T12A' AND Job = 'J1'")
            Assert.Equal(1, CallPrivate("_DeleteJob", {"T12A", "J1", ""}))

            ' UpdateJob through SalesInfo.aspx, signed in with Edit on T12A: the job's remarks are saved.
            Dim b As New Browser(PK)
            ' The page is loaded first so the postback carries that page's form state.
            b.GetPage("/iProject/Projects/SalesInfo.aspx?PID=T12A")
            Assert.Contains("alert('Values have been saved successfully.')", b.PostBack("txtRemarks", "Kick-off 12", "__EVENTTARGET", "lbnSave"))
            Assert.Equal(1, Count("tblPJTProjectJobs WHERE ProjectID = 'T12A' AND Job = '' AND Remarks = 'Kick-off 12'"))

            ' As a calling module signed in as Pia makes them (in-process the login is 0; her person stands for it here):
            ' a job's roles come with the project's overview roles, and duplicating the job copies its type and roles.
            ExecSQLNonQuery("UPDATE tblCtcPersons SET LoginID = 0 WHERE PersonID = 1201")
            ' With person 1201 mapped to login 0, the public CreateJob now passes its check and
            ' returns 1.
            Assert.Equal(1, iProject.CreateJob("T12A", "J1", "GEN", strError))
            ExecSQLNonQuery("INSERT INTO tblPJTProjectRoles (ProjectID, Job, RoleID, RoleType) VALUES ('T12A', 'J1', 1201, 'PM'), ('T12A', '', 2, 'Client')")
            strError = ""
            Dim dt As DataTable = iProject.GetProjectJobRoles("T12A", "J1", "iProject", True, strError)
            ' The job's PM role comes before the project's overview Client role.
            Assert.Equal("PM,Client", String.Join(",", dt.Rows.Cast(Of DataRow)().Select(Function(r) r("RoleTypeKey"))))
            ' DuplicateJob returns 2 here, with no error text, and the copy keeps the type and the
            ' PM role.
            Assert.Equal(2, iProject.DuplicateJob("T12A", "J1", "J2", strError))
            Assert.Equal("", strError)
            Assert.Equal(1, Count("tblPJTProjectJobs WHERE ProjectID = 'T12A' AND Job = 'J2' AND Type = 'GEN'"))
            Assert.Equal(1, Count("tblPJTProjectRoles WHERE ProjectID = 'T12A' AND Job = 'J2' AND RoleType = 'PM'"))
        Finally
            ' LoginID is set back even on failure, since other tests rely on person 1201's login.
            ExecSQLNonQuery("UPDATE tblCtcPersons SET LoginID = 1201 WHERE PersonID = 1201")
            RemoveProjects()
        End Try
    End Sub

    <Fact>
    Public Sub StatusLogKeepsItsCurrentEntry()
        MakeProjects()
        Try
            ' An older QTD entry dated three days back is added, then a second entry copied from
            ' the project's current status.
            ExecSQLNonQuery("INSERT INTO tblPJTStatusLog (ProjectID, Status, DateEffFrom, CreatedBy) SELECT 'T12A', 'QTD', @p0, 1201", Params:={Today.AddDays(-3)})
            ExecSQLNonQuery("INSERT INTO tblPJTStatusLog (ProjectID, Status, DateEffFrom, CreatedBy) SELECT ProjectID, Status, StatusDate, 1201 FROM tblPJTProjects WHERE ProjectID = 'T12A'")
            Dim iOld As Integer = NZInt(ExecSQLScalar("SELECT LogID FROM tblPJTStatusLog WHERE ProjectID = 'T12A' AND Status = 'QTD'"))
            Dim iCur As Integer = NZInt(ExecSQLScalar("SELECT LogID FROM tblPJTStatusLog WHERE ProjectID = 'T12A' AND Status = 'PRS'"))

            Dim strError As String = ""
            Assert.Equal(0, iProject.DeleteStatus("T12A", iOld, strError))
            Assert.Equal(0, iProject.SetStatusCurrent("T12A", iOld, strError))
            ' The two refusals append in call order: delete first, then edit.
            Assert.Equal("You do not have sufficient permission to delete the status for the record.<br>You do not have sufficient permission to edit the status for the record.<br>", strError)

            ' The LogID is passed as a string, and the error returns in args(2).
            Dim args() As Object = {"T12A", CStr(iCur), ""}
            ' The current entry cannot be deleted, so the call returns -1.
            Assert.Equal(-1, CallPrivate("_DeleteStatus", args))
            Assert.Equal("Cannot delete current status.<br>", args(2))
            ' Making the old entry current sets the project's status and date from it.
            Assert.Equal(1, CallPrivate("_SetStatusCurrent", {"T12A", CStr(iOld), ""}))
            Assert.Equal(1, Count("tblPJTProjects WHERE ProjectID = 'T12A' AND Status = 'QTD' AND StatusDate = @p0", Today.AddDays(-3)))
            ' Once QTD is current, the PRS entry can be deleted.
            Assert.Equal(1, CallPrivate("_DeleteStatus", {"T12A", CStr(iCur), ""}))
            args = {"T12A", CStr(iCur), ""}
            ' Deleting it again finds no row: the call returns 0 with an error.
            Assert.Equal(0, CallPrivate("_DeleteStatus", args))
            Assert.Equal("Error deleting status.<br>", args(2))
        Finally
            RemoveProjects()
        End Try
    End Sub

    <Fact>
    Public Sub RoleTypeLookupsRefuseDuplicatesAndTypesInUse()
        ' Leftovers from an earlier run are cleared so the first create can return 1.
        ExecSQLNonQuery("DELETE FROM tblPJTLookup WHERE LookupCat IN ('RType', 'RTypeModule') AND LookupKey IN ('T12Tester', 'T12Mod')")
        Try
            Dim strError As String = ""
            Assert.Equal(1, iProject.CreateRoleType("T12Tester", "Tester", 5, strError))
            Assert.Equal(1, Count("tblPJTLookup WHERE LookupCat = 'RType' AND LookupKey = 'T12Tester' AND Description = 'Tester' AND DispOrder = 5"))
            ' A duplicate create returns -1.
            Assert.Equal(-1, iProject.CreateRoleType("T12Tester", "Tester", 5, strError))
            Assert.Equal(1, iProject.CreateRoleModule("T12Mod", "T12Tester", strError))
            Assert.Equal(-1, iProject.CreateRoleModule("T12Mod", "T12Tester", strError))
            ' The type is still used by the module, so deleting it returns -1.
            Assert.Equal(-1, iProject.DeleteRoleType("T12Tester", strError))
            ' The three refusals are joined with no separator.
            Assert.Equal("RoleType already exist.RoleModule already exist or RoleType does not exist.RoleType still in used by other ProjectRoles or RTypeModules.", strError)
            Assert.Equal(1, iProject.DeleteRoleModule("T12Mod", strError))
            Assert.Equal(1, iProject.DeleteRoleType("T12Tester", strError))
            strError = ""
            ' Nothing is left to delete, so the call returns 0 with a database error.
            Assert.Equal(0, iProject.DeleteRoleModule("T12Mod", strError))
            Assert.Equal("Error deleting records from tblPJTLookup.", strError)
        Finally
            ExecSQLNonQuery("DELETE FROM tblPJTLookup WHERE LookupCat IN ('RType', 'RTypeModule') AND LookupKey IN ('T12Tester', 'T12Mod')")
        End Try
    End Sub

    <Fact>
    Public Sub ScriptQuotesAndTheLoopGuard()
        ' Single quotes gain a backslash, and a backslash is doubled.
        Assert.Equal("O\'Neil\\x", iProject.ScriptQuotes("O'Neil\x"))
        Dim iCounter As Integer, strError As String = ""
        ' The first nine calls pass. The tenth reports a loop, sets the message and resets the
        ' counter to 0.
        For i As Integer = 1 To 9
            Assert.False(iProject.IsInfiniteLoop(iCounter, strError))
        Next
        Assert.True(iProject.IsInfiniteLoop(iCounter, strError))
        Assert.Equal("<li>Infinite loop detected. Please contact the programmer immediately!</li>", strError)
        Assert.Equal(0, iCounter)
    End Sub

    <Fact>
    Public Sub GetStrWhereMatchesLikeExactWildcardAndReverse()
        Dim cols() As String = {"Title", "Client"}
        ' The IDs matched by a WHERE fragment are aggregated and passed through T12Set for
        ' comparison.
        Dim fnIDs = Function(strWhere As String) T12Set(NZStr(ExecSQLScalar("SELECT STRING_AGG(ProjectID, ',') FROM vwPJTProjects WHERE " & strWhere)))
        ' By default each column gets LIKE with % on both sides, an N'' literal and doubled
        ' quotes, joined by OR.
        Assert.Equal("(Title LIKE N'%Kap''pa%' OR Client LIKE N'%Kap''pa%')", iProject.GetStrWhere(cols, "Kap'pa"))
        ' LikeMatch with False drops the % wildcards.
        Assert.Equal("(Title LIKE N'Kappa')", iProject.GetStrWhere({"Title"}, "Kappa", iProjectPickerTextBox.Matching.LikeMatch, False))
        ' ExactMatch with True gives an equality test.
        Assert.Equal("(Title = N'Kappa One')", iProject.GetStrWhere({"Title"}, "Kappa One", iProjectPickerTextBox.Matching.ExactMatch, True))
        ' No columns means no condition, so the result is an empty string.
        Assert.Equal("", iProject.GetStrWhere(New String() {}, "Kappa"))
        MakeProjects()
        Try
            Assert.Equal("T12A,T12B,T12C,T12D", fnIDs(iProject.GetStrWhere(cols, "Kappa")))
            ' All four test clients equal "Kite Co" exactly.
            Assert.Equal("T12A,T12B,T12C,T12D", fnIDs(iProject.GetStrWhere(cols, "Kite Co", iProjectPickerTextBox.Matching.ExactMatch)))
            ' No title or client is exactly "Kappa", so the unwildcarded LIKE matches nothing.
            Assert.Equal("", fnIDs(iProject.GetStrWhere(cols, "Kappa", iProjectPickerTextBox.Matching.LikeMatch, False)))
            ' Reverse: the typed text holds the whole column value.
            Assert.Equal("T12A,T12D", fnIDs(iProject.GetStrWhere({"Title"}, "Kappa One or Kappa Void", iProjectPickerTextBox.Matching.LikeMatch, False, True)))
        Finally
            ' The test projects are removed even when an assert fails.
            RemoveProjects()
        End Try
    End Sub

End Class
