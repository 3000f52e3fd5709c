' Answers AJAX calls for project pages. ProcessRequest reads the Action query-string value and the
' parameter object that PreprocessWebPart hands back, then sends the call to one of three private
' handlers. GetProjectOverview sends the filter lists: project types, stages with counts, and the
' view scopes the user may pick. GetProjectList turns those same filter values into a query over
' vwPJTSales_Projects and answers with JSON rows or an Excel file. GetProjectTabs sends the tab
' links for one project. Each handler writes its own response, and a runtime error is logged and
' answered with an error code rather than raised.
Imports System.Web
Imports System.Web.Services
Imports System.Web.SessionState

Imports FarPoint.Web.Spread
Imports ZenmeRiaMain
Imports IGWebAppSecure

''' <summary>
''' IReadOnlySessionState lets the handler read session state but not change it, so requests that
''' share a session are not serialized behind one another.
''' </summary>
Public Class JSON
    Implements System.Web.IHttpHandler, IReadOnlySessionState

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        On Error GoTo ErrHandler
        Dim ReqParam As Object = Nothing
        ' When PreprocessWebPart returns False, the request stops here with nothing written by
        ' this class. Otherwise ReqParam is a late-bound object whose members are read by name.
        If Not PreprocessWebPart(context, ReqParam) Then Exit Sub
        ' An Action that matches no Case falls through and the handler writes no response of its
        ' own.
        Select Case context.Request.QueryString("Action")

            Case "GenProjectTabs"
                ' GetProjectTabs has no error handler of its own, so an error inside it is caught
                ' by the handler at the end of this method.
                GetProjectTabs(ReqParam.PID)

            Case "GetProjectOverview"
                GetProjectOverview(NZStr(GetProperty(ReqParam, "ProjectTypes")))

            Case "GetProjectList"
                ' Parameters can arrive nested under FNData or at the top level. Both shapes give
                ' the same four values, and NZInt falls back to 0 for Scope.
                If HasProperty(ReqParam, "FNData") Then
                    GetProjectList(
                        NZInt(GetProperty(ReqParam.FNData, "Scope"), 0),
                        GetProperty(ReqParam.FNData, "PjtType"),
                        GetProperty(ReqParam.FNData, "PjtStatus"),
                        GetProperty(ReqParam.FNData, "PjtFilter"))
                Else
                    GetProjectList(
                        NZInt(GetProperty(ReqParam, "Scope"), 0),
                        GetProperty(ReqParam, "PjtType"),
                        GetProperty(ReqParam, "PjtStatus"),
                        GetProperty(ReqParam, "PjtFilter"))
                End If

            Case "ExportProjectList"
                ' Export reads the same parameters as the list and only adds ExportData True, so
                ' GetProjectList sends a spreadsheet instead of JSON rows.
                If HasProperty(ReqParam, "FNData") Then
                    GetProjectList(
                        NZInt(GetProperty(ReqParam.FNData, "Scope"), 0),
                        GetProperty(ReqParam.FNData, "PjtType"),
                        GetProperty(ReqParam.FNData, "PjtStatus"),
                        GetProperty(ReqParam.FNData, "PjtFilter"),
                        True)
                Else
                    GetProjectList(
                        NZInt(GetProperty(ReqParam, "Scope"), 0),
                        GetProperty(ReqParam, "PjtType"),
                        GetProperty(ReqParam, "PjtStatus"),
                        GetProperty(ReqParam, "PjtFilter"),
                        True)
                End If

        End Select
        Exit Sub

ErrHandler:
        ' Errors that the called handlers do not catch themselves end up here and are answered
        ' with ErrSystemError.
        ModuleLog("Error in iProject.JSON.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotify)
        SendJSON(ResultCodes.ErrSystemError, "AJAX Error-Please retry. If this happens again, please inform support.")
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' False makes ASP.NET create a fresh handler instance for every request.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' FilterProjectTypes is a pipe-separated list of type keys. An empty value leaves both lists
    ''' unfiltered.
    ''' </summary>
    Private Sub GetProjectOverview(FilterProjectTypes As String)
        On Error GoTo ErrHandler
        Dim NewJsonData As Object = New Dynamic.ExpandoObject
        Dim DS As DataSet
        Dim SQL As String = ""
        Dim TmpTeamView As Dictionary(Of String, Object)
        ''------------------------------------------
        ''Get Current View Type (Pending, Full,...)
        ''------------------------------------------
        If Len(FilterProjectTypes) > 0 Then
            Dim SQLPjtTypes As String = ""
            If Len(FilterProjectTypes) > 0 Then
                ' Each key is passed through SQLQuotes and the results are joined with commas, so
                ' two keys A|B become two quoted items inside the parentheses added below.
                Dim arrPjtTypes() As String = Split(FilterProjectTypes, "|")
                Dim PjtType As String
                For Each PjtType In arrPjtTypes
                    SQLPjtTypes = SQLPjtTypes & IIf(Len(SQLPjtTypes) > 0, ",", "") & SQLQuotes(PjtType, DBType.DBStringN)
                Next
            End If
            SQLPjtTypes = "(" & SQLPjtTypes & ")"
            ' With a filter, the type list keeps only the given keys, and the stage counts come
            ' from the ByType count function, which receives the whole pipe string instead of the
            ' parsed list. The CASE expression keeps the '- All -' row first and sorts the other
            ' rows by text.
            SQL = "SELECT x.Val, x.Txt FROM (SELECT '' AS Val, '- All -' AS Txt UNION ALL SELECT LookupKey AS Val, [Description] AS Txt FROM tblPJTLookup WHERE LookupCat='ProjectType' AND LookupKey IN " & SQLPjtTypes & ") x ORDER BY CASE WHEN x.Val='' THEN 0 ELSE 99 END, x.Txt; " & _
                "SELECT A.Val, A.Txt FROM (SELECT '' AS Val,'- All -' AS Txt, 0 AS ItemID UNION ALL SELECT [ItemKey] AS Val,[Description]+' ('+CAST(dbo.fnPJT_GetPJTStatusCountByType(ItemKey, 1, 1, " & SQLQuotes(FilterProjectTypes, DBType.DBStringN) & ") AS nvarchar) + ')' AS Txt, ItemID FROM [tblPJTProjectStages])A ORDER BY A.ItemID;"
        Else
            SQL = "SELECT x.Val, x.Txt FROM (SELECT '' AS Val, '- All -' AS Txt UNION ALL SELECT LookupKey AS Val, [Description] AS Txt FROM tblPJTLookup WHERE LookupCat='ProjectType') x ORDER BY CASE WHEN x.Val='' THEN 0 ELSE 99 END, x.Txt; " & _
                  "SELECT A.Val, A.Txt FROM (SELECT '' AS Val,'- All -' AS Txt, 0 AS ItemID UNION ALL SELECT [ItemKey] AS Val,[Description]+' ('+CAST(dbo.fnPJT_GetPJTStatusCount(ItemKey, 1, 1) AS nvarchar) + ')' AS Txt, ItemID FROM [tblPJTProjectStages])A ORDER BY A.ItemID;"
        End If

        DS = Nothing
        ' Tables(0) and Tables(1) follow the order of the two SELECT statements in SQL: types
        ' first, then stages.
        ExecSQLDR(SQL, DS)

        NewJsonData.PjtTypes = New JSONRetTbl(DS.Tables(0), False)
        NewJsonData.PjtStatus = New JSONRetTbl(DS.Tables(1), False)

        Dim ViewTypes As New List(Of Dictionary(Of String, Object))
        ' Admins get All and also Team when CheckTeamPermission holds. Non-admins get Team only
        ' when they also have View on Tmpl:DefaultPJT. My is added for everyone, so ViewTypes is
        ' never empty.
        If IsProjectAdmin(GetCurrentLoginID()) Then
            TmpTeamView = New Dictionary(Of String, Object)
            TmpTeamView.Add("Val", "1")
            TmpTeamView.Add("Txt", "- All -")
            ViewTypes.Add(TmpTeamView)

            If CheckTeamPermission Then
                TmpTeamView = New Dictionary(Of String, Object)
                TmpTeamView.Add("Val", "2")
                TmpTeamView.Add("Txt", "Team")
                ViewTypes.Add(TmpTeamView)
            End If
        Else
            If CheckTeamPermission AndAlso HaveTemplatePermission("Tmpl:DefaultPJT", Permission.View) Then
                TmpTeamView = New Dictionary(Of String, Object)
                TmpTeamView.Add("Val", "2")
                TmpTeamView.Add("Txt", "Team")
                ViewTypes.Add(TmpTeamView)
            End If
        End If

        TmpTeamView = New Dictionary(Of String, Object)
        TmpTeamView.Add("Val", "3")
        TmpTeamView.Add("Txt", "My")
        ViewTypes.Add(TmpTeamView)

        NewJsonData.ViewTypes = ViewTypes

        SendJSON_Dynamic(ResultCodes.Success, "", NewJsonData)
        Exit Sub
ErrHandler:
        ModuleLog("Error in iProject.JSON.ashx.GetProjectOverview() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotify)
        ' A failure in the overview is reported with the list error code, not the system one.
        SendJSON(ResultCodes.ErrGetProjectList, "AJAX Error-Please retry. If this happens again, please inform support.")
    End Sub
    Private Sub GetProjectList(Scope As Integer, PjtType As String, PjtStatus As String, PjtFilter As String, Optional ByVal ExportData As Boolean = False)
        On Error GoTo ErrHandler
        Dim DS As System.Data.DataTable
        Dim SQL As String = String.Empty
        Dim SQLWhere As String = String.Empty
        Dim SQLCols As String = String.Empty
        Dim JsonData As Object
        Dim MyCRoleID As Integer = 0
        Dim VisibleCols As String = String.Empty

        MyCRoleID = iContact.iContact.GetCurrentRoleID(0)

        If Len(PjtStatus) > 0 Then
            Dim SQLPjtStatus As String = ""
            ' Both branches produce a ready comma-separated list of quoted keys that goes straight
            ' into IN (...). For an aggregate, the lookup row's Description is taken as that list.
            ' For a plain stage, the query starts with the stage key and appends every stage whose
            ' ParentID is that stage, doubling embedded quotes. So stage X with children Y and Z
            ' gives 'X','Y','Z', and a stage with no children gives only 'X'.
            If InStr(PjtStatus, "**", CompareMethod.Text) > 0 Then
                'It's Aggregate Status like **Preparation**, get all plus sub stages underneath
                SQLPjtStatus = NZStr(ExecSQLScalar("SELECT [Description] FROM tblPJTLookup WHERE LookupCat=N'PjtStagesAggregate' AND LookupKey=" & SQLQuotes(PjtStatus, DBType.DBStringN)), "")
            Else
                'OK, so it is a Stage... It is possible that stage does not have anyone underneath,
                SQLPjtStatus = NZStr(ExecSQLScalar("DECLARE @ItemKey nvarchar(max); SET @ItemKey=" & SQLQuotes("'" & Replace(PjtStatus, "'", "''") & "'", DBType.DBStringN) & "; " &
                                                   "SELECT @ItemKey=@ItemKey+','''+REPLACE(ItemKey,'''','''''')+'''' FROM tblPJTProjectStages WHERE ParentID=(SELECT ItemID FROM tblPJTProjectStages WHERE ItemKey=" & SQLQuotes(PjtStatus, DBType.DBStringN) & "); " &
                                                   "SELECT @ItemKey;"), "")
            End If
            ' An empty list, which happens when no lookup row matches an aggregate key, answers
            ' with an error and runs no listing query.
            If Len(SQLPjtStatus) > 0 Then
                SQLWhere = " Sts IN (" & SQLPjtStatus & ")"
            Else
                'Invalid Status
                ModuleLog("Error in iProject.JSON.ashx.GetProjectList() Invalid PjtStatus:" & PjtStatus, SeverityLvl.ErrorNotify)
                SendJSON(ResultCodes.ErrGetProjectList, "AJAX Error-Invalid PjtStatus (" & PjtStatus & "). If this happens again, please inform support.")
                Exit Sub
            End If
        End If
        ''------------------------------------------
        ''Get Scope (Pending, Full,...)
        ''------------------------------------------
        ' The scopes are those GetProjectOverview offers: All (1) to admins only, Team (2) with the
        ' team setting and the default template's View right. Any other request is narrowed as My (3).
        If Not IsProjectAdmin(GetCurrentLoginID()) AndAlso Not (Scope = ListingType.ProjectTeam AndAlso CheckTeamPermission AndAlso HaveTemplatePermission("Tmpl:DefaultPJT", Permission.View)) Then Scope = ListingType.MyProjects
        Select Case Scope
            Case ListingType.MyProjects
                ' Only Scope 3 narrows the rows, to projects fnPJT_IsMyProject reports for the
                ' current role. The scopes left to admins and team users add no condition.
                SQLWhere = SQLWhere & IIf(Len(SQLWhere) > 0, " AND ", "") & "dbo.fnPJT_IsMyProject(ProjectID, " & MyCRoleID & ", '') = 1"

        End Select
        ''------------------------------------------
        ''Get Project Type
        ''------------------------------------------
        If Len(PjtType) > 0 Then
            ' The same pipe-list quoting as in GetProjectOverview, applied to the view's [Type]
            ' column.
            Dim arrPjtTypes() As String = Split(PjtType, "|")
            Dim SQLPjtTypes As String = ""
            Dim PjtType1 As String
            For Each PjtType1 In arrPjtTypes
                SQLPjtTypes = SQLPjtTypes & IIf(Len(SQLPjtTypes) > 0, ",", "") & SQLQuotes(PjtType1, DBType.DBStringN)
            Next
            SQLWhere = SQLWhere & IIf(Len(SQLWhere) > 0, " AND ", "") & "[Type] IN (" & SQLPjtTypes & ")"
        End If
        ''------------------------------------------
        ''Get active filters
        ''------------------------------------------
        If Len(PjtFilter) > 0 Then
            ' The filter text matches either an exact ProjectID or a substring of Client or Title.
            ' For example, abc is searched as %abc% in both columns.
            SQLWhere = SQLWhere & IIf(Len(SQLWhere) > 0, " AND ", "") & "([ProjectID]=" & SQLQuotes(PjtFilter, DBType.DBStringN) & " OR [Client] LIKE " & SQLQuotes("%" & PjtFilter & "%", DBType.DBStringN) & " OR [Title] LIKE " & SQLQuotes("%" & PjtFilter & "%", DBType.DBStringN) & ")"
        End If
        ''------------------------------------------
        ''Get columns for grid
        ''------------------------------------------
        SQLCols = ZenmeRiaMain.modMainTblCols.GetModuleSlickGridColNames("PJT.Listing", VisibleCols)
        ' An empty column list ends the request before any listing query runs.
        If Len(SQLCols) <= 0 Then
            SendJSON(ResultCodes.ErrorGeneric, "No access to grid columns.")
            Exit Sub
        End If
        ''------------------------------------------
        ''Submit and convert data to JSON
        ''------------------------------------------
        If ExportData Then
            ' Export has no row cap, while the on-screen list stops at 2000 rows. Both return the
            ' newest CreatedDate first.
            SQL = "SELECT " & SQLCols & " FROM vwPJTSales_Projects" & IIf(Len(SQLWhere) > 0, " WHERE " & SQLWhere, "") & " ORDER BY CreatedDate DESC"
        Else
            SQL = "SELECT TOP 2000 " & SQLCols & " FROM vwPJTSales_Projects" & IIf(Len(SQLWhere) > 0, " WHERE " & SQLWhere, "") & " ORDER BY CreatedDate DESC"
        End If

        DS = Nothing
        ExecSQLDR(SQL, DS)

        If ExportData Then
            ' The file name is stamped with the current year, month, day, hour and minute, so two
            ' exports within the same minute get the same name.
            SendXLSX(DS, "Project_Export_" & Format(Now, "yyyyMMdd_HHmm") & ".xlsx")
            Exit Sub
        End If

        JsonData = New Dynamic.ExpandoObject
        ' The rows are sent under the Tbl member of the JSON payload.
        JsonData.Tbl = New JSONRetTbl(DS, False)

        SendJSON_Dynamic(ResultCodes.Success, "", JsonData)
        Exit Sub
ErrHandler:
        ModuleLog("Error in iProject.JSON.ashx.GetProjectList() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotify)
        SendJSON(ResultCodes.ErrGetProjectList, "AJAX Error-Please retry. If this happens again, please inform support.")
    End Sub

    Private Sub GetProjectTabs(PID As String)
        Dim Title As String = ""
        Dim DS1 As DataTable, DS2 As DataTable
        Dim CRoleCond As String, Msg As String
        Dim PjtCRoleID As String

        DS1 = New DataTable()
        DS2 = New DataTable()

        Msg = ""

        'Get Project's CRoleID
        PjtCRoleID = NZStr(ExecSQLScalar("SELECT CRoleID FROM tblPJTProjects WHERE ProjectID = " & SQLQuotes(PID, DBType.DBStringN)), "")

        Dim MyJSON As Object = New Dynamic.ExpandoObject

        If Len(PjtCRoleID) > 0 Then
            CRoleCond = "CRoleID=" & PjtCRoleID
        End If

        ' Title is filled in by GetProjectDetails4 and sent back as the Title field.
        GetProjectDetails4(PID, "iProject", Title)

        ' The ModName lookup with the lowest DispOrder becomes the module ID that GetTabs
        ' receives.
        Dim DefaultModName As String = NZStr(ExecSQLScalar("SELECT TOP 1 LookupKey, Description FROM tblPJTLookup WHERE LookupCat = 'ModName' ORDER BY DispOrder ASC"), "")

        'GetTabs(DS1, Module as string, ModuleID as string, DataID as string, ForMSTR as boolean) 
        GetTabs(DS1, "PJ", DefaultModName, PID, False)

        ' When no tab rows come back, the response is ErrorGeneric with an empty payload and no
        ' PID or Title.
        If DS1.Rows.Count > 0 Then
            Dim arow As DataRow
            Dim pos As Integer

            DS1.Columns.Add("FullPath")

            For Each arow In DS1.Rows
                ' A Url containing ~ is treated as app-relative and resolved with
                ' VirtualPathUtility.ToAbsolute. PID is then appended with & if the Url already
                ' has a query string, or with ? if not. For example, ~/Pjt/View.aspx in an
                ' application rooted at /app becomes /app/Pjt/View.aspx?PID=P1.
                pos = InStr(arow("Url").ToString, "~")
                If pos > 0 Then
                    arow("FullPath") = VirtualPathUtility.ToAbsolute(arow("Url").ToString()) + IIf(InStr(arow("Url"), "?") > 0, "&PID=", "?PID=") + NZstr(PID, "")
                Else
                    arow("FullPath") = arow("Url").ToString() + IIf(InStr(arow("Url"), "?") > 0, "&PID=", "?PID=") + NZstr(PID, "")
                End If

            Next
            MyJSON.PID = NZstr(PID, "")
            MyJSON.Title = NZStr(Title, "")
            MyJSON.Tbl = New JSONRetTbl(DS1, False)

            SendJSON_Dynamic(ResultCodes.Success, Msg, MyJSON)

            ' The added column is dropped after sending, so DS1 goes back to the columns GetTabs
            ' filled in.
            DS1.Columns.Remove("FullPath")
        Else
            SendJSON_Dynamic(ResultCodes.ErrorGeneric, Msg, MyJSON)
        End If


    End Sub

End Class
