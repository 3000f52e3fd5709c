' Issue: the database's own functions and procedures, each with its branches, run through modData in the batch
' shapes the module sends them (iProject.vb), with the login given as the module would pass it.
Public Class DatabaseRuleTests

    Private Function CreateProject(ByVal LoginID As Integer, Optional ByRef strMsg As String = "") As String
        Dim dt As DataTable = Nothing
        ExecSQLDR("DECLARE @ProjectID NVARCHAR(50), @Msg NVARCHAR(MAX); EXECUTE spPJT_CreateNewProject N'',N'GEN',N'Tmpl:DefaultPJT',N'Rule test',N'Acme Pte Ltd',100,N'PRS'," & _
                  SQLQuotes(Today, DBType.DBDateTime) & ",NULL,NULL,NULL,N'',NULL,N''," & LoginID & ",1,@OProjectID=@ProjectID OUTPUT,@OMsg=@Msg OUTPUT; " & _
                  "SELECT @ProjectID AS ProjectID, @Msg AS Msg;", dt)
        strMsg = NZStr(dt.Rows(0)("Msg"))
        Return NZStr(dt.Rows(0)("ProjectID"))
    End Function

    Private Function RunSuccessBatch(ByVal Exec As String) As DataRow
        Dim dt As DataTable = Nothing
        ExecSQLDR("DECLARE @Success bit,@ReturnMsg nvarchar(500); EXEC " & Exec & ",@Success OUTPUT,@ReturnMsg OUTPUT; SELECT @Success AS Success,@ReturnMsg AS ReturnMsg;", dt)
        Return dt.Rows(0)
    End Function

    <Fact>
    Public Sub CreateProjectWithPermissionBuildsTheWholeRecord()
        Dim pid As String = CreateProject(1)
        Dim strWhere As String = " WHERE ProjectID = " & SQLQuotes(pid)

        Assert.Matches("^\d+$", pid)
        Assert.Equal("PRS", NZStr(ExecSQLScalar("SELECT Status FROM tblPJTProjects" & strWhere)))
        Assert.Equal(1, Count("tblPJTProjectJobs" & strWhere & " AND Job = '' AND Type = 'GEN'"))
        Assert.Equal(1, Count("tblPJTProjectData" & strWhere & " AND FieldName = 'Info\Budget'"))
        Assert.Equal(1, Count("tblPJTProjectRoles" & strWhere & " AND RoleID = 100 AND RoleType = 'Client'"))
        Assert.Equal(1, Count("tblPJTStatusLog" & strWhere & " AND Status = 'PRS' AND CreatedBy = 1"))
        Assert.True(Count("tblPJTProjectSecurity" & strWhere & " AND Target LIKE '%c{admin}%'") > 0)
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
        Assert.False(iProject.HavePermission(pid, 2, iProject.Permission.Security))
        Assert.True(ExecSQLNonQuery("EXECUTE spPJT_DeleteProject " & SQLQuotes(pid)) > 0)
        For Each strTable As String In {"tblPJTProjects", "tblPJTProjectJobs", "tblPJTProjectData", "tblPJTProjectRoles", "tblPJTProjectSecurity", "tblPJTStatusLog"}
            Assert.Equal(0, Count(strTable & " WHERE ProjectID = " & SQLQuotes(pid)))
        Next
        Assert.Equal(0, ExecSQLNonQuery("EXECUTE spPJT_DeleteProject " & SQLQuotes(pid)))
    End Sub

    <Fact>
    Public Sub ProjectRoleIsAddedAndRemoved()
        Dim pid As String = CreateProject(1)
        Dim strRole As String = "tblPJTProjectRoles WHERE RoleID = 3 AND RoleType = 'PM' AND ProjectID = " & SQLQuotes(pid)

        Dim dr As DataRow = RunSuccessBatch("dbo.spPJT_AddProjectPersonRole " & SQLQuotes(pid) & ",1,N'',3,N'PM'")
        Assert.True(NZInt(dr("Success")) <> 0)
        Assert.Equal("", NZStr(dr("ReturnMsg")))
        Assert.Equal(1, Count(strRole))

        dr = RunSuccessBatch("dbo.spPJT_DelProjectPersonRole " & SQLQuotes(pid) & ",1,N'',3,N''")
        Assert.True(NZInt(dr("Success")) <> 0)
        Assert.Equal(0, Count(strRole))
    End Sub

    <Fact>
    Public Sub StatusChangeMovesTheProjectOnlyWhenCurrent()
        Dim pid As String = CreateProject(1)
        Dim strPID As String = SQLQuotes(pid)

        Assert.True(NZInt(RunSuccessBatch("dbo.spPJT_UpdateProjectStatus " & strPID & ",1,N'WIP'," & SQLQuotes(Today.AddDays(-1), DBType.DBDateTime) & ",0,N'logged only'")("Success")) <> 0)
        Assert.Equal("PRS", NZStr(ExecSQLScalar("SELECT Status FROM tblPJTProjects WHERE ProjectID = " & strPID)))
        Dim LogID As Integer = NZInt(ExecSQLScalar("SELECT LogID FROM tblPJTStatusLog WHERE Status = 'WIP' AND Remarks = 'logged only' AND ProjectID = " & strPID))

        Assert.True(NZInt(RunSuccessBatch("dbo.spPJT_UpdateProjectStatus " & strPID & ",1,N'QTD'," & SQLQuotes(Today.AddDays(1), DBType.DBDateTime) & ",1,N''")("Success")) <> 0)
        Assert.Equal(1, Count("tblPJTProjects WHERE Status = 'QTD' AND StatusDate = " & SQLQuotes(Today.AddDays(1), DBType.DBDateTime) & " AND ProjectID = " & strPID))

        Dim dr As DataRow = RunSuccessBatch("dbo.spPJT_UpdateProjectStatus " & strPID & ",1,N'NOSUCH'," & SQLQuotes(Today, DBType.DBDateTime) & ",1,N''")
        Assert.Equal(0, NZInt(dr("Success")))
        Assert.NotEqual("", NZStr(dr("ReturnMsg")))

        ' A logged status is made current with UPDATE ... FROM, touching that project only
        Assert.Equal(1, ExecSQLNonQuery("UPDATE tblPJTProjects SET Status = SL.Status, StatusDate = SL.DateEffFrom FROM tblPJTProjects P INNER JOIN tblPJTStatusLog SL ON" & _
                                        " P.ProjectID = SL.ProjectID AND SL.LogID = " & LogID & " AND P.ProjectID = " & strPID))
        Assert.Equal("QTD", NZStr(ExecSQLScalar("SELECT Status FROM tblPJTProjects WHERE ProjectID = '9001'")))
    End Sub

    <Fact>
    Public Sub NextProjectIDIsDigitsAndNewEachTime()
        Dim strSQL As String = "SELECT dbo.fnPJT_GetNextProjectID(" & SQLQuotes(Now, DBType.DBDateTime) & ", N'GEN', 100)"
        Dim strFirst As String = NZStr(ExecSQLScalar(strSQL))

        Assert.Matches("^\d+$", strFirst)
        Assert.NotEqual(strFirst, NZStr(ExecSQLScalar(strSQL)))
        Assert.Equal(0, Count("tblPJTProjects WHERE ProjectID = " & SQLQuotes(strFirst)))
    End Sub

    <Fact>
    Public Sub AccessCheckFollowsSecurityTargetsRolesAndAdmin()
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

        Assert.Equal(fnCount("N'PRS', 1, 0") + fnCount("N'QTD', 1, 0"), fnCount("N'Sales', 1, 0"))
        Assert.Equal(1, fnCount("N'QTD', 3, 2"))
        Assert.Equal(0, fnCount("N'QTD', 3, 4"))
        Assert.Equal(Count("tblPJTProjects P INNER JOIN tblPJTProjectJobs J ON J.ProjectID = P.ProjectID AND J.Job = '' WHERE P.Status = 'WIP' AND J.Type = 'EVT'"), _
                     NZInt(ExecSQLScalar("SELECT dbo.fnPJT_GetPJTStatusCountByType(N'WIP', 1, 1, N'EVT')")))
        Assert.Equal(fnCount("N'WIP', 1, 0"), NZInt(ExecSQLScalar("SELECT dbo.fnPJT_GetPJTStatusCountByType(N'WIP', 1, 1, N'GEN|EVT')")))
    End Sub

End Class
