' The database's own functions and procedures, each with its branches, run through modData in the batch
' shapes the module sends them (iProject.vb), with the login given as the module would pass it.
Public Class DatabaseRuleTests

    Private Function CreateProject(ByVal LoginID As Integer, Optional ByRef strMsg As String = "") As String
        Dim dt As DataTable = Nothing
        ' The creation procedure's output parameters are returned through a trailing SELECT, so
        ' ExecSQLDR yields them as one row. @p0 is today's date and @p1 the login.
        ExecSQLDR("DECLARE @ProjectID NVARCHAR(50), @Msg NVARCHAR(MAX); EXECUTE spPJT_CreateNewProject N'',N'GEN',N'Tmpl:DefaultPJT',N'Rule test',N'Acme Pte Ltd',100,N'PRS'," & _
                  "@p0,NULL,NULL,NULL,N'',NULL,N'',@p1,1,@OProjectID=@ProjectID OUTPUT,@OMsg=@Msg OUTPUT; " & _
                  "SELECT @ProjectID AS ProjectID, @Msg AS Msg;", dt, Params:={Today, LoginID})
        ' The message comes back through the optional ByRef argument. A refused creation leaves
        ' the returned ID empty, as the refusal test expects.
        strMsg = NZStr(dt.Rows(0)("Msg"))
        Return NZStr(dt.Rows(0)("ProjectID"))
    End Function

    Private Function RunSuccessBatch(ByVal Exec As String, ByVal ParamArray Params() As Object) As DataRow
        Dim dt As DataTable = Nothing
        ' @Success and @ReturnMsg are appended as the last two arguments. Exec must therefore end
        ' with its own last input argument and no trailing comma.
        ExecSQLDR("DECLARE @Success bit,@ReturnMsg nvarchar(500); EXEC " & Exec & ",@Success OUTPUT,@ReturnMsg OUTPUT; SELECT @Success AS Success,@ReturnMsg AS ReturnMsg;", dt, Params:=Params)
        Return dt.Rows(0)
    End Function

    <Fact>
    Public Sub CreateProjectWithPermissionBuildsTheWholeRecord()
        ' Login 1 may use the template; the refusal test below shows login 3 may not.
        Dim pid As String = CreateProject(1)
        Dim strWhere As String = " WHERE ProjectID = @p0"

        Assert.Matches("^\d+$", pid)
        Assert.Equal("PRS", NZStr(ExecSQLScalar("SELECT Status FROM tblPJTProjects" & strWhere, Params:={pid})))
        Assert.Equal(1, Count("tblPJTProjectJobs" & strWhere & " AND Job = '' AND Type = 'GEN'", pid))
        Assert.Equal(1, Count("tblPJTProjectData" & strWhere & " AND FieldName = 'Info\Budget'", pid))
        Assert.Equal(1, Count("tblPJTProjectRoles" & strWhere & " AND RoleID = 100 AND RoleType = 'Client'", pid))
        Assert.Equal(1, Count("tblPJTStatusLog" & strWhere & " AND Status = 'PRS' AND CreatedBy = 1", pid))
        ' Only the presence of an admin target is checked, not how many security rows are made.
        Assert.True(Count("tblPJTProjectSecurity" & strWhere & " AND Target LIKE '%c{admin}%'", pid) > 0)
    End Sub

    <Fact>
    Public Sub CreateProjectWithoutTemplatePermissionIsRefused()
        Dim strMsg As String = ""
        Assert.Equal("", CreateProject(3, strMsg))
        Assert.NotEqual("", strMsg)
    End Sub

    <Fact>
    Public Sub DeleteProjectRemovesDependantsAndCountsThem()
        Dim pid As String = CreateProject(1)
        ' A fresh project gives login 2 no Security right.
        Assert.False(iProject.HavePermission(pid, 2, iProject.Permission.Security))
        ' ExecSQLNonQuery returns affected rows, so a delete that removed anything returns more
        ' than zero.
        Assert.True(ExecSQLNonQuery("EXECUTE spPJT_DeleteProject @p0", Params:={pid}) > 0)
        For Each strTable As String In {"tblPJTProjects", "tblPJTProjectJobs", "tblPJTProjectData", "tblPJTProjectRoles", "tblPJTProjectSecurity", "tblPJTStatusLog"}
            Assert.Equal(0, Count(strTable & " WHERE ProjectID = @p0", pid))
        Next
        ' A second delete finds nothing and affects zero rows without failing.
        Assert.Equal(0, ExecSQLNonQuery("EXECUTE spPJT_DeleteProject @p0", Params:={pid}))
    End Sub

    <Fact>
    Public Sub ProjectRoleIsAddedAndRemoved()
        Dim pid As String = CreateProject(1)
        Dim strRole As String = "tblPJTProjectRoles WHERE RoleID = 3 AND RoleType = 'PM' AND ProjectID = @p0"

        ' Success is non-zero and the message is empty; exactly one PM row with role 3 results.
        Dim dr As DataRow = RunSuccessBatch("dbo.spPJT_AddProjectPersonRole @p0,1,N'',3,N'PM'", pid)
        Assert.True(NZInt(dr("Success")) <> 0)
        Assert.Equal("", NZStr(dr("ReturnMsg")))
        Assert.Equal(1, Count(strRole, pid))

        ' The delete passes an empty role type yet still removes the PM row.
        dr = RunSuccessBatch("dbo.spPJT_DelProjectPersonRole @p0,1,N'',3,N''", pid)
        Assert.True(NZInt(dr("Success")) <> 0)
        Assert.Equal(0, Count(strRole, pid))
    End Sub

    <Fact>
    Public Sub StatusChangeMovesTheProjectOnlyWhenCurrent()
        Dim pid As String = CreateProject(1)

        ' Dated yesterday with the fifth argument 0, the WIP status is only logged, and the
        ' project keeps PRS.
        Assert.True(NZInt(RunSuccessBatch("dbo.spPJT_UpdateProjectStatus @p0,1,N'WIP',@p1,0,N'logged only'", pid, Today.AddDays(-1))("Success")) <> 0)
        Assert.Equal("PRS", NZStr(ExecSQLScalar("SELECT Status FROM tblPJTProjects WHERE ProjectID = @p0", Params:={pid})))
        ' The ID of that logged row is kept for the UPDATE ... FROM at the end.
        Dim LogID As Integer = NZInt(ExecSQLScalar("SELECT LogID FROM tblPJTStatusLog WHERE Status = 'WIP' AND Remarks = 'logged only' AND ProjectID = @p0", Params:={pid}))

        ' With the fifth argument 1, the project moves to QTD with tomorrow as its StatusDate.
        Assert.True(NZInt(RunSuccessBatch("dbo.spPJT_UpdateProjectStatus @p0,1,N'QTD',@p1,1,N''", pid, Today.AddDays(1))("Success")) <> 0)
        Assert.Equal(1, Count("tblPJTProjects WHERE Status = 'QTD' AND StatusDate = @p1 AND ProjectID = @p0", pid, Today.AddDays(1)))

        ' An unknown status code returns Success 0 with a message.
        Dim dr As DataRow = RunSuccessBatch("dbo.spPJT_UpdateProjectStatus @p0,1,N'NOSUCH',@p1,1,N''", pid, Today)
        Assert.Equal(0, NZInt(dr("Success")))
        Assert.NotEqual("", NZStr(dr("ReturnMsg")))

        ' A logged status is made current with UPDATE ... FROM, touching that project only
        Assert.Equal(1, ExecSQLNonQuery("UPDATE tblPJTProjects SET Status = SL.Status, StatusDate = SL.DateEffFrom FROM tblPJTProjects P INNER JOIN tblPJTStatusLog SL ON" & _
                                        " P.ProjectID = SL.ProjectID AND SL.LogID = @p1 AND P.ProjectID = @p0", Params:={pid, LogID}))
        ' Seed project 9001 is outside the join, so its status must still read QTD after the
        ' update.
        Assert.Equal("QTD", NZStr(ExecSQLScalar("SELECT Status FROM tblPJTProjects WHERE ProjectID = '9001'")))
    End Sub

    <Fact>
    Public Sub NextProjectIDIsDigitsAndNewEachTime()
        ' The arguments are the date, job type GEN and 100. The result is read as a string to test
        ' its form.
        Dim strSQL As String = "SELECT dbo.fnPJT_GetNextProjectID(@p0, N'GEN', 100)"
        Dim strFirst As String = NZStr(ExecSQLScalar(strSQL, Params:={Now}))

        Assert.Matches("^\d+$", strFirst)
        ' Two calls in a row must give different IDs, and the first must not be an existing
        ' project.
        Assert.NotEqual(strFirst, NZStr(ExecSQLScalar(strSQL, Params:={Now})))
        Assert.Equal(0, Count("tblPJTProjects WHERE ProjectID = @p0", strFirst))
    End Sub

    <Fact>
    Public Sub AccessCheckFollowsSecurityTargetsRolesAndAdmin()
        ' Login 2 may edit 9001 but not view 9002. Login 3 may only view 9001, login 4 has no
        ' right on it, and only login 1 is a project admin.
        Assert.True(iProject.HavePermission("9001", 2, iProject.Permission.Edit))
        Assert.False(iProject.HavePermission("9002", 2, iProject.Permission.View))
        Assert.True(iProject.HavePermission("9001", 3, iProject.Permission.View))
        Assert.False(iProject.HavePermission("9001", 3, iProject.Permission.Edit))
        Assert.False(iProject.HavePermission("9001", 4, iProject.Permission.View))
        Assert.True(iProject.IsProjectAdmin(1))
        Assert.False(iProject.IsProjectAdmin(2))
    End Sub

    <Fact>
    Public Sub StatusCountsFollowScopeStageTreeAndType()
        Dim fnCount = Function(strArgs As String) NZInt(ExecSQLScalar("SELECT dbo.fnPJT_GetPJTStatusCount(" & strArgs & ")"))

        ' "Sales" is checked as the sum of PRS and QTD for the same remaining arguments.
        Assert.Equal(fnCount("N'PRS', 1, 0") + fnCount("N'QTD', 1, 0"), fnCount("N'Sales', 1, 0"))
        ' With 3 as the second argument, the count depends on the third: 2 gives one QTD project
        ' and 4 gives none.
        Assert.Equal(1, fnCount("N'QTD', 3, 2"))
        Assert.Equal(0, fnCount("N'QTD', 3, 4"))
        ' The expected value is computed directly from projects whose main job (Job = '') has type
        ' EVT.
        Assert.Equal(Count("tblPJTProjects P INNER JOIN tblPJTProjectJobs J ON J.ProjectID = P.ProjectID AND J.Job = '' WHERE P.Status = 'WIP' AND J.Type = 'EVT'"), _
                     NZInt(ExecSQLScalar("SELECT dbo.fnPJT_GetPJTStatusCountByType(N'WIP', 1, 1, N'EVT')")))
        ' A pipe-separated list covers both types. It matches the untyped WIP count, so every WIP
        ' seed project's main job is GEN or EVT.
        Assert.Equal(fnCount("N'WIP', 1, 0"), NZInt(ExecSQLScalar("SELECT dbo.fnPJT_GetPJTStatusCountByType(N'WIP', 1, 1, N'GEN|EVT')")))
    End Sub

End Class
