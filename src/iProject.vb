Imports iContact.modData
Imports iKnowledgeBase
Imports IGWebAppSecure
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI

''' <summary>
''' Gathers the project-management operations behind a web application: project, job, role, status
''' and field-data records, all kept in SQL tables, plus a few page helpers for tabs, dropdowns and
''' row highlighting. Many public methods first check the caller's permission through
''' HavePermission, HaveTemplatePermission or HaveFieldPermission, and then call a private
''' underscore counterpart that builds SQL text and runs it through ExecSQLScalar, ExecSQLNonQuery
''' or ExecSQLDR. Failures are reported by appending text to a ByRef strError instead of throwing.
''' The module shares DebugLevel, PJTFileDir, PJTFileRootID and CheckTeamPermission, which
''' InitModule loads from tblPJTLookup; FileLog2 reads DebugLevel, and the file-path functions
''' depend on the two PJTFile values.
''' </summary>
Public Module iProject

    ' #Names and enumerations
    '##Enum Permission
    Public Enum Permission
        ''' <summary>
        ''' These integers go into the security SQL unchanged, through NZint(PermissionType). Delete
        ''' needs Security, reads need View, and most changes need Edit.
        ''' </summary>
        Security = 1
        Edit = 2
        Add = 3
        View = 4
    End Enum

    ''' <summary>
    ''' Initialised when the module is first touched, through a database query; InitModule reads it
    ''' again. FileLog2 writes a message only when the message's level is at or below this value.
    ''' </summary>
    Friend DebugLevel As Integer = GetDebugLevel()
    ''' <summary>
    ''' Read from lookup PJTConfig/PJTDir. Empty means not configured, and
    ''' GetRelativeFilePathForProjectID then returns an empty path.
    ''' </summary>
    Friend PJTFileDir As String
    ''' <summary>
    ''' Read from lookup PJTConfig/PJTDirRootID. Zero or less means not configured. It becomes the
    ''' RootID parameter of the file-manager URL.
    ''' </summary>
    Friend PJTFileRootID As Integer

    '##Enum FunnelType
    Public Enum FunnelType
        ''' <summary>
        ''' getTypeCond maps Productions to DispOrder &gt;= 0 and Sales to negative DispOrder, and
        ''' adds no condition for All. GetPhaseFirstStatus limits only Productions to non-negative
        ''' DispOrder.
        ''' </summary>
        All = 1         'Used for status dropdown in autocreate events
        Sales = 2
        Productions = 3
    End Enum

    '##Enum FieldType: tblPJTFieldNames.FieldType codes the listings format by
    Public Enum FieldType
        FTDate = 1
        FTNumber = 2
        FTCurrency = 3
    End Enum

    '##Enum PermissionLevel: the SalesAndProject/CheckTeamPermission setting
    Public Enum PermissionLevel
        NoTeams = 0
        TeamNoAdmin = 1
    End Enum

    '##Enum ListingType: the listing scopes, as fnPJT_GetPJTStatusCount takes them
    Public Enum ListingType
        Admin = 1
        ProjectTeam = 2
        MyProjects = 3
    End Enum

    'Add permissions Support
    Friend CheckTeamPermission as Integer
    'version 2.0 supports permissions

    ' #Functions
    ''' <summary>
    ''' Sets up this project management system
    ''' Also initializes the Debug Level
    ''' </summary>
    ''' <returns>True</returns>
    Public Function InitModule(Optional ByRef ErrMsg As String = "") As Boolean
        ' Any runtime error in the lookups jumps to ErrHandler. bOK is still False at that point,
        ' so the function returns False.
        On Error GoTo ErrHandler
        Dim bOK As Boolean = False

        ' Read again so that a DebugLevel changed in the lookup table since the module loaded
        ' takes effect.
        DebugLevel = GetDebugLevel()
        
        ' An empty result means the PJTDir row is missing or blank. A default '\Projects' row is
        ' then inserted and read back, so later file-path calls have a directory.
        PJTFileDir = GetLookupDesc("PJTConfig", "PJTDir")
        If Len(PJTFileDir) <= 0 Then
            ExecSQLNonQuery("INSERT INTO tblPJTLookup (LookupCat,LookupKey,Description) VALUES ('PJTConfig','PJTDir','\Projects')")
            PJTFileDir = GetLookupDesc("PJTConfig", "PJTDir")
        End If
        ' NZint with default 0 turns a missing or non-numeric root ID into 0. That triggers the
        ' insert of a default '1' row below.
        PJTFileRootID = NZint(GetLookupDesc("PJTConfig", "PJTDirRootID"), 0)
        If PJTFileRootID <= 0 Then
            ExecSQLNonQuery("INSERT INTO tblPJTLookup (LookupCat,LookupKey,Description) VALUES ('PJTConfig','PJTDirRootID','1')")
            PJTFileRootID = NZint(GetLookupDesc("PJTConfig", "PJTDirRootID"), 0)
        End If

        'Add permissions Support
        CheckTeamPermission = NZint(ExecSQLScalar("SELECT [Description] FROM tblPJTLookup WHERE LookupCat='SalesAndProject' AND LookupKey='CheckTeamPermission'"),0)
        
        ' Set only after every step has run without error. The label below then returns it.
        bOK = True

' The normal path and the error handler both leave through this label.
ExitFunction:
        Return bOK

ErrHandler:
        ' Appends rather than assigns, so messages the caller already collected are kept.
        ErrMsg &= "PJT InitModule Err " & Err.Number & ": " & Err.Description
        GoTo ExitFunction
    End Function

    ''' <summary>
    ''' Returns the Description of the first tblPJTLookup row with the given category and key.
    ''' Callers test Len of the result to decide whether the setting exists.
    ''' </summary>
    Friend Function GetLookupDesc(ByVal Category As String, ByVal Key As String) As String
        Dim sql As String
        sql = "SELECT TOP 1 Description FROM tblPJTLookup" & _
                    " WHERE (LookupCat=" & SQLQuotes(Category, DBType.DBStringN) & ")" & _
                    " AND (LookupKey=" & SQLQuotes(Key, DBType.DBStringN) & ")"
        Return NZStr(ExecSQLScalar(sql))
    End Function

    '##Function HavePermission(pjID, ModName, PermissionType) Check if current user have the right permission to a project
    Public Function HavePermission(ByVal ProjectID As String, ByVal ModName As String, ByVal PermissionType As Permission) As Boolean
        ' Checks against the logged-in user. The check's SQL does not use ModName, so the result
        ' depends only on project, permission and login.
        HavePermission = _HavePermission(ProjectID, ModName, PermissionType, Main.GetCurrentLoginID())
    End Function

    ''' <summary>
    ''' Same check for an explicit login; ModName is passed as empty.
    ''' </summary>
    Public Function HavePermission(ByVal ProjectID As String, ByVal LoginID As Integer, ByVal PermissionType As Permission) As Boolean
        HavePermission = _HavePermission(ProjectID, "", PermissionType, LoginID)
    End Function

    ''' <summary>
    ''' Field-level check for the logged-in user, against tblPJTFieldNamesSecurity.
    ''' </summary>
    Public Function HaveFieldPermission(ByVal FieldName As String, ByVal PermissionType As Permission) As Boolean
        HaveFieldPermission = _HaveFieldPermission(FieldName, PermissionType, Main.GetCurrentLoginID())
    End Function

    Public Function HaveFieldPermission(ByVal FieldName As String, ByVal LoginID As Integer, ByVal PermissionType As Permission) As Boolean
        HaveFieldPermission = _HaveFieldPermission(FieldName, PermissionType, LoginID)
    End Function

    ''' <summary>
    ''' Template-level check for the logged-in user. Templates are stored as ProjectID values in
    ''' tblPJTProjectSecurity.
    ''' </summary>
    Public Function HaveTemplatePermission(ByVal TemplateID As String, ByVal PermissionType As Permission) As Boolean
        HaveTemplatePermission = _HaveTemplatePermission(TemplateID, PermissionType, Main.GetCurrentLoginID())
    End Function

    Public Function HaveTemplatePermission(ByVal TemplateID As String, ByVal LoginID As Integer, ByVal PermissionType As Permission) As Boolean
        HaveTemplatePermission = _HaveTemplatePermission(TemplateID, PermissionType, LoginID)
    End Function

    ''' <summary>
    ''' Uses no login parameter: the private function reads an SQL condition from
    ''' Session("RecipientString") and falls back to the current user's admin status.
    ''' </summary>
    Public Function HaveFieldNameTemplatePermission(ByVal TemplateID As String, ByVal PermissionType As Permission) As Boolean
        HaveFieldNameTemplatePermission = _HaveFieldNameTemplatePermission(TemplateID, PermissionType)
    End Function

    ''' <summary>
    ''' Admin status, which also overrides every HavePermission, HaveFieldPermission and
    ''' HaveTemplatePermission check.
    ''' </summary>
    Public Function IsProjectAdmin() As Boolean
        IsProjectAdmin = _IsProjectAdmin(Main.GetCurrentLoginID())
    End Function

    Public Function IsProjectAdmin(ByVal LoginID As Integer) As Boolean
        IsProjectAdmin = _IsProjectAdmin(LoginID)
    End Function

    Public Function CreateNewProjectAutoIDWithStatus(ByVal Title As String, _
                                        ByVal Client As String, _
                                        ByVal CRoleID As String, _
                                        ByVal Type As String, _
                                        ByVal Status As String, _
                                        Optional ByVal StatusDate As String = "", _
                                        Optional ByVal TemplateID As String = "Tmpl:DefaultPJT", _
                                        Optional ByVal EstValue As String = "", _
                                        Optional ByVal DragOnSales As String = "", _
                                        Optional ByVal EstSaleClosure As String = "", _
                                        Optional ByVal Source As String = "", _
                                        Optional ByVal EstSaleConfidence As String = "", _
                                        Optional ByRef strError As String = "", _
                                        Optional ByVal CheckPermission As Boolean = True) As String

        ' Does no permission check of its own. CheckPermission is sent to the stored procedure as
        ' 1 or 0, sModule as empty, and the current login as creator. Returns the generated
        ' project ID, or empty on failure.
        Return _CreateNewProjectAutoGenIDSP(Type, Title, Client, CRoleID, Status, StatusDate, EstValue, DragOnSales, EstSaleClosure, Source, EstSaleConfidence, "", Main.GetCurrentLoginID(), TemplateID, CheckPermission, strError)
    End Function

    Public Function DeleteProject(ByVal ProjectID As String, Optional ByRef strError As String = Nothing) As Integer
        ' Deleting needs Security rather than Edit permission. When denied, the Integer result
        ' stays at its default 0.
        If HavePermission(ProjectID, "iProject", Permission.Security) Then
            DeleteProject = _DeleteProject(ProjectID, strError)
        Else
            strError &= "<li>You do not have sufficient permission to delete the record.</li>"
        End If
    End Function

    Public Function GetProjectData(ByVal ProjectID As String, ByRef dt As DataTable, Optional ByRef strError As String = Nothing) As Integer
        ' Returns the number of data rows read into dt. When denied, dt is untouched and the
        ' result is 0.
        If HavePermission(ProjectID, "iProject", Permission.View) Then
            GetProjectData = _GetProjectData(ProjectID, dt)
        Else
            strError &= "<li>You do not have sufficient permission to view the record.</li>"
        End If
    End Function

    Public Sub GetProjectDetails4(ByVal ProjectID As String, ByVal ModName As String, Optional ByRef Title As String = Nothing, _
                Optional ByRef Status As String = Nothing, Optional ByRef StatusDate As String = Nothing, _
                Optional ByRef EstValue As String = Nothing, Optional ByRef DragOnSales As String = Nothing, Optional ByRef EstSaleClosure As String = Nothing, _
                Optional ByRef Source As String = Nothing, _
                Optional ByRef EstSaleConfidence As String = Nothing, _
                Optional ByRef strError As String = Nothing)
        ' When denied, every ByRef output keeps the value the caller passed in.
        If HavePermission(ProjectID, ModName, Permission.View) Then
            _GetProjectDetails3(ProjectID, ModName, Title, Status, StatusDate, EstValue, DragOnSales, EstSaleClosure, Source, EstSaleConfidence, strError)
        Else
            strError &= "<li>You do not have sufficient permission to view the record</li>"
        End If
    End Sub

    ''' <summary>
    ''' for use by iCal autocreate
    ''' </summary>
    Public Function CreateNewProject6(ByVal ProjectID As String, _
                                        ByVal Title As String, _
                                        ByVal Client As String, _
                                        ByVal CRoleID As String, _
                                        ByVal Type As String, _
                                        ByVal Status As String, _
                                        Optional ByVal StatusDate As String = Nothing, _
                                        Optional ByVal TemplateID As String = "Default", _
                                        Optional ByVal EstValue As String = Nothing, _
                                        Optional ByVal DragOnSales As String = Nothing, _
                                        Optional ByVal EstSaleClosure As String = Nothing, _
                                        Optional ByVal Source As String = Nothing, Optional ByVal EstSaleConfidence As String = Nothing, Optional ByRef strError As String = Nothing) As Integer
        ' The project does not exist yet, so the check is Edit on the template whose security rows
        ' will be copied. CRoleID is a String here but an Integer in _CreateNewProject3, so a
        ' non-numeric value fails in that conversion.
        If HaveTemplatePermission(TemplateID, Permission.Edit) Then
            CreateNewProject6 = _CreateNewProject3(ProjectID, Title, Type, Status, StatusDate, Client, CRoleID, TemplateID, EstValue, DragOnSales, EstSaleClosure, Source, EstSaleConfidence, strError)
        Else
            strError &= "<li>You do not have sufficient permission to use that security template.</li>"
        End If
    End Function

    ''' The purpose of this function is to detect an infinite loop situation
    ''' and to prevent a crash.  An error message will be reported.
    ''' <param name="iCounter">Must be an integer variable, however it receives no
    '''     predetermined value.  Just declare it and use it.  Do not try to manage it.
    '''     This function will manage it to detect a problem.</param>
    ''' <param name="strError">This is an optional variable.  The purpose of this variable is
    '''     to insert a custom error message if one is desired.</param>
    ''' <param name="iTries">Here, by default, specify a conservative range for
    '''     detection of an infinite loop.  In otherwords, don't set this too high.
    '''     You decide the threshold (number of times a loop is assumed to be infinite).
    '''     The default value is 10.
    Public Function IsInfiniteLoop(ByRef iCounter As Integer, Optional ByRef strError As String = "", Optional ByVal iTries As Integer = 10) As Boolean
        ' With the default iTries of 10, calls 1 to 9 return False and call 10 returns True and
        ' resets the counter to 0.
        IsInfiniteLoop = _IsInfiniteLoop(iCounter, strError, iTries)
    End Function

    ' #Subs
    Friend Function ReplaceWordSpecialChar(ByVal strText As String) As String

        ' Replaces the characters with codes 145 to 150 by two apostrophes, two double quotes, the
        ' letter o and a hyphen, in that order. Chr maps these codes through the system's ANSI
        ' code page.
        ReplaceWordSpecialChar = Replace(Replace(Replace(Replace(Replace(Replace(strText, Chr(145), "'"), Chr(146), "'"), Chr(147), """"), Chr(148), _
                            """"), Chr(149), "o"), Chr(150), "-")
    End Function

    Public Function ScriptQuotes(ByVal Value As String) As String
        ScriptQuotes = _ScriptQuotes(Value)
    End Function

    ''' <summary>
    ''' The private function joins one condition per column with OR and wraps the result in
    ''' parentheses. An empty column array gives an empty string.
    ''' </summary>
    Public Function GetStrWhere(ByVal strArr() As String, ByVal strMatch As String, _
                Optional ByVal CondMatch As iProjectPickerTextBox.Matching = iProjectPickerTextBox.Matching.LikeMatch, _
                Optional ByVal AddWildCard As Boolean = True, _
                Optional ByVal ReverseMatching As Boolean = False) As String
        GetStrWhere = _GetStrWhere(strArr, strMatch, CondMatch, AddWildCard, ReverseMatching)
    End Function

    ' #Private functions
    Private Function _HavePermission(ByVal ProjectID As String, ByVal ModName As String, ByVal PermissionType As Permission, ByVal LoginID As Integer) As Boolean
        Dim sql As String

        ' The database function decides access from project, permission number and login. Any
        ' non-zero scalar means granted; no row or NULL gives 0 through NZint.
        sql = "SELECT dbo.fnPJT_CanAccessProjectID (" & SQLQuotes(ProjectID, DBType.DBStringN) & _
           "," & SQLQuotes(NZint(PermissionType), DBType.DBNumeric) & _
           "," & SQLQuotes(LoginID, DBType.DBNumeric) & ")"

        If NZint(ExecSQLScalar(sql), 0) <> 0 Then Return True

        ' Project admins pass even when the database function refuses.
        Return IIf(IsProjectAdmin(LoginID), True, False)

    End Function

    Private Function _HaveFieldPermission(ByVal FieldName As String, ByVal PermissionType As Permission, ByVal LoginID As Integer) As Boolean
        Dim sql As String

        ' A security row with an empty or NULL TagName joins to every role-tag row, so any login
        ' holding at least one tagged role qualifies. Otherwise the login must hold a role
        ' carrying that exact tag.
        sql = "SELECT TOP(1) 1 " & _
              "FROM tblPJTFieldNamesSecurity FS " & _
              "INNER JOIN tblCtcRoleTags RT ON ((LEN(ISNULL(FS.TagName,''))=0) OR (RT.TagName=FS.TagName)) " & _
              "INNER JOIN tblCtcRoles R ON R.RoleID=RT.RoleID " & _
              "INNER JOIN tblCtcPersons P ON P.PersonID=R.PersonID " & _
              "WHERE P.LoginID=" & SQLQuotes(LoginID, DBType.DBNumeric) & " " & _
              "AND FS.FieldName=" & SQLQuotes(FieldName, DBType.DBStringN) & " " & _
              "AND FS.Permission=" & SQLQuotes(NZint(PermissionType), DBType.DBNumeric)

        ' Level 5, so this is written only when DebugLevel is 5 or more.
        FileLog2("iProject> _HaveFieldPermission> sql> " & sql, 5)

        ' SELECT TOP(1) 1 returns 1 when a match exists and no row otherwise; no row becomes 0.
        If NZint(ExecSQLScalar(sql), 0) = 1 Then Return True

        Return IIf(IsProjectAdmin(LoginID), True, False)

    End Function

    '##Function _HaveTemplatePermission Check if current user have the right permission to update a template
    Private Function _HaveTemplatePermission(ByVal TemplateID As String, ByVal PermissionType As Permission, ByVal LoginID As Integer) As Boolean
        Dim sql As String

        ' Same tag matching as the field check, but against tblPJTProjectSecurity rows whose
        ' ProjectID holds the template ID.
        sql = "SELECT TOP(1) 1 FROM tblPJTProjectSecurity PS " & _
            "INNER JOIN tblCtcRoleTags RT ON ((LEN(ISNULL(PS.TagName,''))=0) OR (RT.TagName=PS.TagName)) " & _
            "INNER JOIN tblCtcRoles R ON R.RoleID=RT.RoleID " & _
            "INNER JOIN tblCtcPersons P ON P.PersonID=R.PersonID " & _
            "WHERE P.LoginID=" & SQLQuotes(LoginID, DBType.DBNumeric) & "AND PS.ProjectID=" & SQLQuotes(TemplateID, DBType.DBStringN) & _
            " AND PS.Permission=" & SQLQuotes(NZint(PermissionType), DBType.DBNumeric)

        FileLog2("iProject> _HaveTemplatePermission> sql> " & sql, 5)

        If NZint(ExecSQLScalar(sql), 0) = 1 Then Return True

        Return IIf(IsProjectAdmin(LoginID), True, False)

    End Function

    Private Function _HaveFieldNameTemplatePermission(ByVal TemplateID As String, ByVal PermissionType As Permission) As Boolean

        Dim Result As Boolean
        Dim sql, sFieldNameQuery As String

        ' The session value is used as raw SQL condition text. It must be set before this runs, or
        ' the query ends in a bare AND.
        sFieldNameQuery = " AND " & HttpContext.Current.Session("RecipientString")

        sql = "SELECT TOP 1 NULL FROM tblPJTTemplateSecurity Where ModName = 'FieldName' AND Permission = " & PermissionType _
                    & " AND TemplateID = " & SQLQuotes(TemplateID, DBType.DBStringN) _
                    & sFieldNameQuery

        ' SELECT TOP 1 NULL returns DBNull when a row matches and Nothing when none does. So
        ' Result is True exactly when a matching template row exists.
        Result = IsDBNull(ExecSQLScalar(sql))

        If Not Result Then
            ' With no matching row, access falls back to the current user's admin status.
            Result = IsProjectAdmin()
        End If

        Return Result

    End Function

    '##Function _IsProjectAdmin Check if the LoginID is a iProject admin or software support
    Private Function _IsProjectAdmin(ByVal LoginID As Integer) As Boolean
        'Different logic from SP spPJT_IsProjectAdmin

        Dim sql As String = "SELECT TOP(1) 1 FROM tblPJTProjectSecurity PS " & _
                            "INNER JOIN tblCtcRoleTags RT ON RT.TagName = PS.TagName " & _
                            "INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID " & _
                            "INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID " & _
                            "WHERE PS.ProjectID = 'Sec:SnPAdmin' AND P.LoginID = " & LoginID

        ' Admin means holding a role whose tag equals the TagName on a security row of the
        ' pseudo-project 'Sec:SnPAdmin'. Unlike the other checks, an empty TagName matches nothing
        ' here, because the join is a plain equality.
        If NZint(ExecSQLScalar(sql), 0) = 1 Then Return True

        Return False

    End Function

    Private Function _CreateNewProjectAutoGenIDSP(ByVal ProjectType As String, _
                                        ByVal Title As String, _
                                        ByVal Client As String, _
                                        ByVal CRoleID As String, _
                                        ByVal Status As String, _
                                        ByVal StatusDate As String, _
                                        ByVal EstValue As String, _
                                        ByVal DragOnSales As String, _
                                        ByVal EstSalesClosure As String, _
                                        ByVal Source As String, _
                                        ByVal EstSaleConfidence As String, _
                                        ByVal sModule As String, _
                                        ByVal LoginID As String, _
                                        ByVal TemplateID As String, _
                                        ByVal CheckPermission As Boolean, _
                                        Optional ByRef strError As String = "") As String

        Dim sql As String = String.Empty
        Dim NewProjectID As String = String.Empty
        Dim dt As DataTable = Nothing
        Dim dr As DataRow
        Try
            ' An empty ProjectID is sent so that spPJT_CreateNewProject generates the ID. The two
            ' OUTPUT parameters are selected back as a one-row result, because ExecSQLDR only
            ' reads result sets.
            sql = "DECLARE @ProjectID NVARCHAR(50), @Msg NVARCHAR(MAX); EXECUTE spPJT_CreateNewProject " &
                    SQLQuotes(NewProjectID, DBType.DBStringN) & "," &
                    SQLQuotes(ProjectType, DBType.DBStringN) & "," &
                    SQLQuotes(TemplateID, DBType.DBStringN) & "," &
                    SQLQuotes(Title, DBType.DBStringN) & "," &
                    SQLQuotes(Client, DBType.DBStringN) & "," &
                    SQLQuotes(CRoleID, DBType.DBNumeric) & "," &
                    SQLQuotes(Status, DBType.DBStringN) & "," &
                    SQLQuotes(StatusDate, DBType.DBDateTime) & "," &
                    SQLQuotes(EstValue, DBType.DBNumeric) & "," &
                    SQLQuotes(DragOnSales, DBType.DBNumeric) & "," &
                    SQLQuotes(EstSalesClosure, DBType.DBDateTime) & "," &
                    SQLQuotes(Source, DBType.DBStringN) & "," &
                    SQLQuotes(EstSaleConfidence, DBType.DBNumeric) & "," &
                    SQLQuotes(sModule, DBType.DBStringN) & "," &
                    SQLQuotes(LoginID, DBType.DBNumeric) & "," &
                    SQLQuotes(IIf(CheckPermission, 1, 0), DBType.DBNumeric) &
                    ",@OProjectID=@ProjectID OUTPUT,@OMsg=@Msg OUTPUT; " &
                    "SELECT @ProjectID AS ProjectID, @Msg AS Msg;"

            If ExecSQLDR(sql, dt) > 0 Then
                ' Each Msg is appended to strError; if several rows came back, the ID of the last
                ' one is kept.
                For Each dr In dt.Rows
                    NewProjectID = NZstr(dr.Item("ProjectID"))
                    strError &= NZstr(dr.Item("Msg"))
                Next
            End If

            ' An empty ID is the only failure signal here. Any text the procedure returned in Msg
            ' has already been added to strError before the generic message.
            If Len(NewProjectID) > 0 Then
                _CreateNewProjectAutoGenIDSP = NewProjectID
            Else
                strError &= "<li>Error generating new project id! Please contact software support</li>"
                ' Level 0, so this is written whenever DebugLevel is 0 or more.
                FileLog2("iProject> CreateNewProjectAutoGenID_SP> Bad project id:" & NewProjectID, 0)
                _CreateNewProjectAutoGenIDSP = ""
            End If
        Catch ex As Exception
            ' An exception is logged and turned into an empty ID, so callers never see it thrown.
            FileLog2("iProject> CreateNewProjectAutoGenID_SP> ex.Message> " & ex.Message, 0)
            strError &= "<li>Error creating project record! Please contact software support</li>"
            _CreateNewProjectAutoGenIDSP = ""
        End Try

    End Function

    Private Function _DeleteProject(ByVal ProjectID As String, ByRef strError As String) As Integer
        Try
            ' The result is the number of rows spPJT_DeleteProject reports, and 0 if anything
            ' throws.
            _DeleteProject = 0
            Dim InfoID As Integer = 0
            ' The InfoID must be read before the procedure removes the project row, or the
            ' attached knowledge-base item could no longer be found.
            InfoID = NZInt(ExecSQLScalar("SELECT InfoID FROM tblPJTProjects WHERE ProjectID=" & SQLQuotes(ProjectID, DBType.DBStringN)), 0)
            ' A knowledge-base deletion failure only adds text to strError; the project is still
            ' deleted.
            If InfoID > 0 Then KBFileDeletion(InfoID, strError)
            _DeleteProject += ExecSQLNonQuery("EXECUTE spPJT_DeleteProject " & SQLQuotes(ProjectID, DBType.DBStringN))

            ' Logged after the delete has run, with "Delete" as the action.
            Main.LogChanges("tblPJTProjects", ProjectID, "Delete")

        Catch ex As Exception
            FileLog2("iProject> _DeleteProject> ex.Message> " & ex.Message, 0)
            strError &= "<li>Error deleting project record! Please contact software support</li>"
        End Try
    End Function

	Private Function _GetProjectData(ByVal ProjectID As String, ByRef dt As DataTable) As Integer
		' Lets callers pass Nothing and get a new table back through the ByRef.
		If dt Is Nothing Then dt = New DataTable
		' Each field row is joined with its job, which supplies the project Type for that job, and
		' with its field definition. Rows are sorted by FieldName. The returned value is the row
		' count.
		_GetProjectData = ExecSQLDR("SELECT PD.FieldName, PD.FieldData, PJ.Type, FN.FieldType, ISNULL(FN.DefaultValueURL,'') AS DefaultValueURL FROM " & _
			"tblPJTProjectData PD INNER JOIN tblPJTProjectJobs PJ ON PD.ProjectID = PJ.ProjectID AND PD.Job = PJ.Job " & _
			"INNER JOIN tblPJTFieldNames FN on PD.FieldName = FN.FieldName " & _
			"WHERE PD.ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN) & " ORDER BY PD.FieldName", dt)
	End Function

    Private Sub _GetProjectDetails3(ByVal ProjectID As String, ByVal ModName As String, _
                        Optional ByRef Title As String = Nothing, _
                        Optional ByRef Status As String = Nothing, _
                        Optional ByRef StatusDate As String = Nothing, _
                        Optional ByRef EstValue As String = Nothing, Optional ByRef DragOnSales As String = Nothing, Optional ByRef EstSaleClosure As String = Nothing, _
                        Optional ByRef Source As String = Nothing, Optional ByRef EstSaleConfidence As String = Nothing, _
                        Optional ByRef strError As String = Nothing)

        ' Reads a single tblPJTProjects row into the ByRef outputs. With no row they keep their
        ' incoming values. Exceptions are only logged and never reach strError.
        Dim dt As DataTable = Nothing

        Dim sql As String = "SELECT TOP(1) [Title],[Status],[EstValue],[DragOnSales],[EstSaleClosure],[Source],[EstSaleConfidence],[StatusDate]" & _
            " FROM [tblPJTProjects]" & _
            " WHERE [ProjectID]=" & SQLQuotes(ProjectID, DBType.DBStringN)

        Try
            If ExecSQLDR(sql, dt) > 0 Then
                Dim dr As DataRow = dt.Rows(0)
                Title = NZstr(dr.Item("Title"))
                Status = NZstr(dr.Item("Status"))
                ' Dates and numbers come back as NZstr text, formatted by whatever conversion
                ' NZstr applies.
                StatusDate = NZstr(dr.Item("StatusDate"))
                EstValue = NZstr(dr.Item("EstValue"))
                DragOnSales = NZstr(dr.Item("DragOnSales"))
                EstSaleClosure = NZstr(dr.Item("EstSaleClosure"))
                Source = NZstr(dr.Item("Source"))
                EstSaleConfidence = NZstr(dr.Item("EstSaleConfidence"))
                dr = Nothing
            End If
        Catch ex As Exception
            FileLog2("iProject->_GetProjectDetails3->ex.Message=" & ex.Message, 0)
        Finally
            ' The table is disposed in Finally, so it is released on both the success and the
            ' exception path.
            If dt IsNot Nothing Then dt.Dispose()
        End Try

    End Sub

    '** _CreateNewProject3 includes EstValue,DragOnSales,EstSaleClosure,Source,EstSaleConfidence
    Private Function _CreateNewProject3(ByVal ProjectID As String, ByVal Title As String, ByVal Type As String, ByVal Status As String, ByVal StatusDate As String, _
                        ByVal Client As String, ByVal CRoleID As Integer, ByVal TemplateID As String, ByVal EstValue As String, ByVal DragOnSales As String, ByVal EstSaleClosure As String, _
                        ByVal Source As String, ByVal EstSaleConfidence As String, ByRef strError As String) As Integer

        Dim sql As String
        ' The INSERT runs only if the ID is unused and Type is a registered ProjectType. Numeric
        ' fields that fail IsNumeric and closure dates that fail IsDate become SQL NULL. Source
        ' becomes NULL only when it is Nothing, so an empty string is stored as is.
        sql = "IF NOT EXISTS (SELECT ProjectID FROM tblPJTProjects WHERE ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN) & _
                    ") AND EXISTS (SELECT LookupKey FROM tblPJTLookup WHERE LookupCat = 'ProjectType' AND LookupKey = " & SQLQuotes(Type, DBType.DBStringN) & ")" & _
                    "INSERT INTO tblPJTProjects (ProjectID, Title, Client, CRoleID, Status, EstValue, DragOnSales, EstSaleClosure, Source, EstSaleConfidence, CreatedBy) " & _
                        "VALUES" & _
                        " (" & SQLQuotes(ProjectID, DBType.DBStringN) & _
                        ", " & SQLQuotes(Title, DBType.DBStringN) & _
                        ", " & SQLQuotes(Client, DBType.DBStringN) & _
                        ", " & CRoleID & _
                        ", " & SQLQuotes(Status, DBType.DBStringN) & _
                        ", " & IIf(IsNumeric(EstValue), EstValue, "NULL") & _
                        ", " & IIf(IsNumeric(DragOnSales) = True, DragOnSales, "NULL") & _
                        ", " & IIf(IsDate(EstSaleClosure), SQLQuotes(EstSaleClosure, DBType.DBDateTime), "NULL") & _
                        ", " & IIf(Source Is Nothing, "NULL", SQLQuotes(Source, DBType.DBStringN)) & _
                        ", " & IIf(IsNumeric(EstSaleConfidence) = True, EstSaleConfidence, "NULL") & _
                        ", " & Main.GetCurrentLoginID() & ")"

        _CreateNewProject3 = ExecSQLNonQuery(sql)

        ' The code treats -1 as the IF guard having skipped the insert, which happens for a taken
        ' ID or an unknown type. Both failure results become -2, which _CreateNewProjectAutoID
        ' takes as a signal to try the next ID.
        Select Case _CreateNewProject3
            Case 0
                strError &= "Error inserting records into tblPJTProjects."
                _CreateNewProject3 = -2
            Case -1
                strError &= "ID already in use, please use another ID."
                _CreateNewProject3 = -2
            Case Else
                ' After the row exists, setup runs in this order: status log, root job "", blank
                ' field rows, client role, then security rows. The status goes through the public
                ' ChangeStatus, so it is subject to the Edit permission check on the new project.
                ChangeStatus(ProjectID, Status, StatusDate, , , strError)
                _CreateJob(ProjectID, "", Type, strError)

                ' Adds one empty data row on the root job for each field name linked to the
                ' project type.
                sql = "INSERT INTO tblPJTProjectData (ProjectID, Job, FieldName, CreatedBy) " & _
                    "SELECT " & SQLQuotes(ProjectID, DBType.DBStringN) & ", '', FieldName, " & Main.GetCurrentLoginID() & _
                    " FROM tblPJTTypeFieldNames WHERE ProjectType = " & SQLQuotes(Type, DBType.DBStringN)
                ExecSQLNonQuery(sql)

                _CreateProjectRole(ProjectID, "", CRoleID, "Client", strError)

                ' Copies the template's security rows, but only for ModName values registered
                ' under lookup 'ModName'. Target passes through GenCreatorParserSQL, so a c{...}
                ' placeholder in it becomes c{current user name}.
                sql = "INSERT INTO tblPJTProjectSecurity (ProjectID, ModName, Permission, Target) " & _
                            "SELECT " & SQLQuotes(ProjectID, DBType.DBStringN) & ", ModName, Permission, " & GenCreatorParserSQL("Target") & _
                            " FROM tblPJTTemplateSecurity INNER JOIN tblPJTLookup ON LookupCat = 'ModName' AND ModName = LookupKey" & _
                            " WHERE TemplateID = " & SQLQuotes(TemplateID, DBType.DBStringN)

                ' -3 means the project row was written but it has no security rows. Steps already
                ' done are not undone.
                If ExecSQLNonQuery(sql) = 0 Then
                    _CreateNewProject3 = -3
                    strError &= "Error inserting records into tblPJTProjectSecurity."
                End If
        End Select

    End Function

    Private Function _IsInfiniteLoop(ByRef iCounter As Integer, ByRef strError As String, ByVal iTries As Integer) As Boolean

        iCounter += 1
        If iCounter >= iTries Then
            strError &= "<li>Infinite loop detected. Please contact the programmer immediately!</li>"
            ' The counter is reset so that the same variable can guard another loop.
            iCounter = 0
            Return True
        End If
        Return False

    End Function

    Private Function _ScriptQuotes(ByVal value As String) As String
        ' Backslashes are doubled before quotes are escaped, so the backslash added in front of a
        ' quote is not doubled in turn: it's becomes it\'s, and a\b becomes a\\b.
        _ScriptQuotes = Replace(Replace(value, "\", "\\"), "'", "\'")
    End Function

    ' to use the iPJT picker to get all the StrWhere for multiple fields matching StrMatch 
    ' for eg. Assign a person name to RoleID and Organisation, then we need to use picker to match Org or asigned RoleID
    Private Function _GetStrWhere(ByVal strArr() As String, ByVal strMatch As String, _
        ByVal CondMatch As iProjectPickerTextBox.Matching, ByVal AddWildCard As Boolean, ByVal ReverseMatching As Boolean) As String

        Dim Result As String = ""
        Dim Condition As String = ""
        Dim strMethod As String = "="
        Dim strStrMatch As String = strMatch

        ' Any other Matching value keeps "=" and the search text without wildcards.
        If CondMatch = iProjectPickerTextBox.Matching.LikeMatch Then
            strMethod = "LIKE"
            If AddWildCard Then
                strStrMatch = "%" & strMatch & "%"
            Else
                strStrMatch = strMatch
            End If
        End If

        Dim i As Integer
        For i = 0 To strArr.Length - 1
            ' Example with columns Org and RoleID, match abc and wildcards on: Org LIKE quoted
            ' %abc% OR RoleID LIKE quoted %abc%. ReverseMatching also matches rows whose column
            ' text appears inside the search text. An empty column becomes '«»' so that it cannot
            ' turn into a match-everything '%%'.
            Condition &= " OR " & strArr(i) & " " & strMethod & " " & SQLQuotes(strStrMatch, DBType.DBStringN) & _
                                    IIf(ReverseMatching, " OR " & SQLQuotes(strMatch, DBType.DBStringN) & " " & strMethod & " '%'+CASE WHEN LEN(" & strArr(i) & ") > 0 THEN CAST(" & strArr(i) & " AS NVARCHAR) ELSE '«»' END+'%'", "")
        Next i

        ' Mid from position 5 removes the leading " OR "; with no columns Condition stays empty
        ' and the result is "".
        If Len(Condition) > 4 Then
            Result = "(" & Mid(Condition, 5) & ")"
        End If

        Return Result

    End Function

    Private Function GetDebugLevel() As Integer

        ' A missing or non-numeric setting gives 0, which writes only level-0 messages.
        GetDebugLevel = NZint(ExecSQLScalar("SELECT Description FROM tblPJTLookup WHERE LookupCat = 'AppSettings' AND LookupKey = 'DebugLevel'"), 0)

    End Function

    Friend Function IsProjectRole(ByVal ProjectID As String) As Boolean

        ' True when the logged-in user holds any role on the project, in any job.
        Dim sql As String = "SELECT TOP(1) 1 " & _
                               "FROM tblPJTProjectRoles PR " & _
                               "INNER JOIN tblCtcRoles R ON R.RoleID=PR.RoleID " & _
                               "INNER JOIN tblCtcPersons P ON P.PersonID=R.PersonID " & _
                               "WHERE PR.ProjectID=" & SQLQuotes(ProjectID, DBType.DBStringN) & " AND P.LoginID=" & Main.GetCurrentLoginID

        Return IIf(NZint(ExecSQLScalar(sql), 0) = 1, True, False)

    End Function

    Friend Sub ModuleLog(ByVal strData As String, Optional ByVal NotifySeverityLevel As modLogging.SeverityLvl = modLogging.SeverityLvl.ErrorNotify _
                , Optional ByVal ForceLogToTxtFile As Boolean = False, Optional ByVal ForceDoNotLogToDB As Boolean = False)
        ' Forwards to the shared logger under the source name "iproject".
        modLogging.Log("iproject", strData, NotifySeverityLevel, ForceLogToTxtFile, ForceDoNotLogToDB)
    End Sub

    ' For logging debug info within dll that can be used to monitor and debug bugs etc. that only occur during certain runtime situations.
    ' To turn this logging ON or OFF simply change the DebugLevel within tblPJTLookup: WHERE LookupCat = 'AppSettings' AND LookupKey = 'DebugLevel'

    Friend Function FileLog2(ByVal strData As String, Optional ByVal LogIfUnderOrEqualDebugLvl As Integer = 0) As Boolean
        ' Logging errors, such as a missing log directory, are skipped so they cannot break the
        ' calling operation. The function never assigns its result, so it returns False.
        On Error Resume Next
        If LogIfUnderOrEqualDebugLvl <= DebugLevel Then    ' Only log it IF messsage to log is under or equal to DebugLevel setting in the database
            ' One file per day, named with the date as yyyyMMdd, inside modLogging.LogDir.
            ' AppendText creates the file if it is missing.
            Dim PathNameDate As String = modLogging.LogDir & "\" & "iPJTLog_" & Format(Today, "yyyyMMdd") & ".txt"
            Dim LogFile As System.IO.TextWriter = System.IO.File.AppendText(PathNameDate)
            LogFile.Write(Now() & " -> " & strData & vbCrLf)
            LogFile.Close()
        End If

    End Function

    Friend Function FileLog2(ByVal Provider As String, ByVal Method As String, ByVal strData As String, Optional ByVal LogIfUnderOrEqualDebugLvl As Integer = 0) As Boolean
        ' Same filtering and daily file as the other overload, with provider and method added
        ' before the message and separated by " -> ".
        On Error Resume Next
        If LogIfUnderOrEqualDebugLvl <= DebugLevel Then    ' Only log it IF messsage to log is under or equal to DebugLevel setting in the database
            Dim PathNameDate As String = modLogging.LogDir & "\" & "iPJTLog_" & Format(Today, "yyyyMMdd") & ".txt"
            Dim LogFile As System.IO.TextWriter = System.IO.File.AppendText(PathNameDate)
            LogFile.Write(Now() & " -> " & Provider & " -> " & Method & " -> " & strData & vbCrLf)
            LogFile.Close()
        End If

    End Function

    Friend Function GetRoleID(ByVal LoginID As Integer, Optional ByVal EntityType As String = "I") As Integer
        Try
            ' Picks the first role of the login's person with the given entity type. The
            ' Organisation length must be 0 when the type is "I", compared without regard to case,
            ' and 1 for any other type.
            Dim sql As String = "SELECT TOP(1) R.[RoleID] FROM [tblCtcPersons] P " & _
                        "INNER JOIN [tblCtcRoles] R ON P.[PersonID]=R.[PersonID] " & _
                        "WHERE P.[LoginID]=" & LoginID & " AND P.[EntityType]=" & SQLQuotes(EntityType, DBType.DBStringN) & _
                        " AND LEN(ISNULL(R.[Organisation],''))=" & IIf(UCase(EntityType) = "I", 0, 1)

            GetRoleID = NZint(ExecSQLScalar(sql))
        Catch ex As Exception
            FileLog2("iProject->GetRoleID->ex.Message:" & ex.Message, 0)
            ' An exception is logged and gives 0, the same as no match.
            GetRoleID = 0
        End Try
    End Function

    Friend Function GetNextProjectID(ByVal RecDate As Date, ByVal PrjType As String, ByVal CRoleID As Integer) As String
        Dim sql As String
        ' The database function derives the next ID from date, project type and client role. Retry
        ' loops call it again with a fresh Now on each attempt.
        sql = "SELECT dbo.fnPJT_GetNextProjectID(" & SQLQuotes(RecDate, DBType.DBDateTime) & _
                    ", " & SQLQuotes(PrjType, DBType.DBStringN) & _
                    ", " & SQLQuotes(CRoleID, DBType.DBNumeric) & ")"
        Return NZstr(ExecSQLScalar(sql))
    End Function

    Friend Sub HighlightRowOnHover(ByVal pg As Page, Optional ByVal dg As DataGrid = Nothing)

        If dg IsNot Nothing Then
            Dim dgi As DataGridItem
            For Each dgi In dg.Items
                ' The handlers call the highlight function that the script block below defines.
                dgi.Attributes.Add("onMouseOver", "highlight(this, 1)")
                dgi.Attributes.Add("onMouseOut", "highlight(this, 0)")
            Next
        End If

        ' The key "hiLiteDgRow" registers the script once per page, however many grids call this.
        ' The script adds or removes the ' hgh ' CSS class.
        If pg.ClientScript.IsClientScriptBlockRegistered("hiLiteDgRow") = False Then
            pg.ClientScript.RegisterClientScriptBlock(pg.GetType, "hiLiteDgRow", "<script>function highlight(elrw, flag) { elrw.className = (flag == 1) ? elrw.className + ' hgh ' : elrw.className.replace(' hgh ','') } </script>")
        End If

    End Sub

    Friend Function getTypeCond(ByVal FType As FunnelType, Optional ByVal tblAlias As String = "", Optional ByVal bShowStatusCX As Boolean = False) As String

        Dim FInCond As String = ""
        ' With tblAlias "S" the column is S.DispOrder; with no alias it is DispOrder.
        Dim DispCol As String = IIf(Len(tblAlias) > 0, tblAlias & ".", "") & "DispOrder"

        ' Examples with alias S: Productions gives " AND S.DispOrder >= 0 AND S.DispOrder < 100",
        ' and the flag drops the < 100 cap. Sales gives " AND (S.DispOrder < 0)", and the flag
        ' adds OR >= 100 OR = 0. All gives "". The leading AND lets callers append the result to
        ' an existing WHERE.
        Select Case FType
            Case FunnelType.Productions
                FInCond &= " AND " & DispCol & " >= 0" & IIf(bShowStatusCX, "", " AND " & DispCol & " < 100")
            Case FunnelType.Sales
                FInCond &= " AND (" & DispCol & " < 0" & IIf(bShowStatusCX, " OR " & DispCol & " >= 100 OR " & DispCol & " = 0", "") & ")"
        End Select

        getTypeCond = FInCond

    End Function

    Friend Function GetFieldValueList(ByVal Key As String) As String
        Dim sql As String

        ' Value lists are stored as lookup rows in category FieldDataValueList, keyed by the list
        ' name.
        sql = "SELECT Description FROM tblPJTLookup WHERE LookupKey = " & SQLQuotes(Key, DBType.DBStringN) & _
            " AND LookupCat = " & SQLQuotes("FieldDataValueList", DBType.DBStringN)

        GetFieldValueList = ExecSQLScalar(sql)
    End Function

    Friend Function GenTargetSpecialTagParserSQL(ByVal Fieldname As String, ByVal PrefixPattern As String, ByVal SuffixPattern As String) As String

        ' Builds an SQL CASE over the column named in Fieldname. When the prefix occurs, the text
        ' from the prefix up to the first suffix character after it is replaced everywhere by
        ' prefix + current user name + suffix. Example with prefix c{ and suffix }: "a c{x} b"
        ' becomes "a c{<user>} b". The @fld placeholder is then replaced with the column name.
        GenTargetSpecialTagParserSQL = Replace(" CASE WHEN CHARINDEX(" & SQLQuotes(PrefixPattern, DBType.DBStringN) & _
                        ", @fld) > 0 THEN REPLACE(@fld, SUBSTRING(@fld, CHARINDEX(" & SQLQuotes(PrefixPattern, DBType.DBStringN) & _
                        ", @fld), CHARINDEX(" & SQLQuotes(SuffixPattern, DBType.DBStringN) & _
                        ", SUBSTRING(@fld, CHARINDEX(" & SQLQuotes(PrefixPattern, DBType.DBStringN) & ", @fld), LEN(@fld)))), " & _
                        SQLQuotes(PrefixPattern & Main.GetCurrentUserName() & SuffixPattern, DBType.DBStringN) & ") " & _
                        " ELSE @fld END", "@fld", Fieldname)
    End Function

    Friend Function GenCreatorParserSQL(ByVal Fieldname As String) As String
        ' The same CASE expression fixed to the c{ and } markers. _CreateNewProject3 uses it to
        ' stamp the creator into copied security targets.
        GenCreatorParserSQL = Replace(" CASE WHEN CHARINDEX('c{', @fld) > 0 THEN REPLACE(@fld, SUBSTRING(@fld, CHARINDEX('c{', @fld), CHARINDEX('}', " & _
                        "SUBSTRING(@fld, CHARINDEX('c{', @fld), LEN(@fld)))), " & SQLQuotes("c{" & Main.GetCurrentUserName() & "}", DBType.DBStringN) & ") " & _
                        "ELSE @fld END ", "@fld", Fieldname)
    End Function

    Friend Sub KBFileDeletion(ByVal InfoID As Integer, Optional ByRef strError As String = "")
        ' Works on the latest version only. Its files are deleted first, then the version, then
        ' the item, and each step runs only if the one before returned True.
        Dim Ver As String = KBAPI.GetLatestVersion(InfoID)
        If KBAPI.DelAllVerFiles(InfoID, Ver, strError) Then
            If KBAPI.DelNuggetVersion(InfoID, Ver, strError) Then KBAPI.DeleteNugget(InfoID, strError)
        End If
    End Sub

    Friend Sub AssignDDLValue(ByVal Value As Object, ByRef DDL As ListControl, Optional ByVal AddIfNotPresent As Boolean = True, Optional ByVal Text As String = "", Optional ByVal Index As Integer = 0)

        On Error GoTo ErrHandler

        ' ListControl raises an argument exception when the value is not among its items. Visual
        ' Basic reports that as error 5, which the handler catches.
        DDL.SelectedValue = NZstr(Value)
        Exit Sub

ErrHandler:

        If AddIfNotPresent Then
            Select Case Err.Number

                Case 5

                    ' The insert position is clamped to the range 0 to Count. With 3 items, an
                    ' Index of 7 becomes 3, which appends at the end, and -2 becomes 0.
                    Index = Math.Max(Math.Min(Index, DDL.Items.Count), 0)
                    ' Text falls back to the value itself when no display text is given. Errors
                    ' other than 5, or AddIfNotPresent False, leave the list unchanged.
                    DDL.Items.Insert(Index, New ListItem(IIf(Len(Text) > 0, Text, NZstr(Value, "")), NZstr(Value, "")))
                    DDL.SelectedIndex = Index


            End Select

        End If

    End Sub

    Friend Sub Swap(ByRef A As Object, ByRef B As Object)
        Dim C As Object

        Try
            ' Values are swapped only when both have the same runtime type. A Nothing argument
            ' throws here, which is logged, and nothing is swapped.
            If A.GetType Is B.GetType Then
                C = A
                A = B
                B = C
            End If
        Catch ex As Exception
            FileLog2("iProject> Swap> ex.Message> " & ex.Message, 0)
        End Try
    End Sub

    Friend Sub AddLinkToPanel(ByVal panelNum As Panel, ByVal PageName As String, ByVal strQueryString As String, _
                                              ByVal lnkText As String, ByVal bSelected As Boolean, Optional ByVal index As Integer = -1)
        Dim lnkButton As New HyperLink

        ' The selected tab is styled differently and its onClick returns false, so clicking the
        ' current tab does not navigate.
        lnkButton.CssClass = IIf(bSelected, "Selectedtablink", "tablink")
        lnkButton.Text = lnkText
        If bSelected Then
            lnkButton.Attributes.Add("onClick", "return false;")
        End If

        lnkButton.NavigateUrl = PageName & strQueryString

        ' -1 appends the link; any other index inserts it at that position among the panel's
        ' controls.
        If index = -1 Then
            panelNum.Controls.Add(lnkButton)
        Else
            panelNum.Controls.AddAt(index, lnkButton)
        End If

    End Sub

    Friend Sub AddLinkToMultiPanel(ByRef panelNum As Panel, ByVal PageName As String, ByVal strQueryString As String, _
                                              ByVal lnkText As String, ByVal bSelected As Boolean, Optional ByVal fixTab As Integer = 6)


        Dim lnkButton As New HyperLink
        Dim lnkTD As New HtmlControls.HtmlTableCell
        Dim bDone As Boolean = False

        lnkButton.CssClass = IIf(bSelected, "Selectedmtablink", "Mtablink")
        lnkButton.Text = lnkText

        If bSelected Then
            lnkButton.Attributes.Add("onClick", "return false;")
        End If

        lnkButton.NavigateUrl = PageName & strQueryString

        lnkTD.Controls.Add(lnkButton)
        ' The panel is expected to hold only tables built below, each with one row in Controls(0).
        ' A new cell joins the last table's row while that row has fewer than fixTab cells; with
        ' the default 6, the seventh link starts a second table.
        If panelNum.Controls.Count > 0 Then
            If panelNum.Controls(panelNum.Controls.Count - 1).Controls(0).Controls.Count < fixTab Then
                panelNum.Controls(panelNum.Controls.Count - 1).Controls(0).Controls.Add(lnkTD)
                bDone = True
            End If
        End If

        ' A new single-row table with class pnMTabs starts the next line of tabs.
        If Not bDone Then
            Dim MtabsTable As New HtmlControls.HtmlTable

            MtabsTable.CellSpacing = 0
            MtabsTable.CellPadding = 0
            MtabsTable.Border = 0

            MtabsTable.Attributes.Add("class", "pnMTabs")

            MtabsTable.Controls.Add(New HtmlControls.HtmlTableRow())
            MtabsTable.Controls(0).Controls.Add(lnkTD)

            panelNum.Controls.Add(MtabsTable)

        End If

    End Sub

    Friend Sub BeautifyMultiTabs(ByRef panelNum As Panel, Optional ByVal SelectedCss As String = "Selectedmtablink")

        Dim SelectedTableIndex As Integer = -1

        ' Each table is searched for the first cell whose link carries SelectedCss. Every control
        ' in each row must be a table cell holding a HyperLink as its first child, or the cast
        ' fails.
        For i As Integer = 0 To panelNum.Controls.Count - 1
            For Each ctl As HtmlControls.HtmlTableCell In panelNum.Controls(i).Controls(0).Controls
                If CType(ctl.Controls(0), HyperLink).CssClass = SelectedCss Then
                    SelectedTableIndex = i
                    ' Setting i to Count stops the outer loop, because Next moves it past the
                    ' upper bound.
                    i = panelNum.Controls.Count
                    Exit For
                End If
            Next
        Next

        ' Move selected table to the very end
        If SelectedTableIndex = -1 Then Exit Sub
        Dim SelectedTable As HtmlControls.HtmlTable
        ' Run after every AddLinkToMultiPanel call. The table holding the selected tab is moved to
        ' the end and restyled as pnLastMTabs, so it renders as the last line of tabs.
        SelectedTable = panelNum.Controls(SelectedTableIndex)
        SelectedTable.Attributes("class") = "pnLastMTabs"
        panelNum.Controls.RemoveAt(SelectedTableIndex)
        panelNum.Controls.Add(SelectedTable)

    End Sub

    Private Sub _GetProjectJobDetails(ByVal ProjectID As String, ByVal ModName As String, ByVal Job As String, _
            Optional ByRef Title As String = Nothing, Optional ByRef CreatedDate As String = Nothing, Optional ByRef CreatedBy As String = Nothing, _
            Optional ByRef Status As String = Nothing, Optional ByRef InfoID As String = Nothing, Optional ByRef Remarks As String = Nothing, _
            Optional ByRef Type As String = Nothing, Optional ByRef strError As String = Nothing)

        ' Only the outputs the caller passed as non-Nothing become columns; passing "" asks for
        ' that column. If none are asked for, no query runs and a message is added.
        Dim sql As String = _
                            IIf(Title Is Nothing, "", ", Title") & _
                            IIf(CreatedDate Is Nothing, "", ", P.CreatedDate") & _
                            IIf(CreatedBy Is Nothing, "", ", P.CreatedBy") & _
                            IIf(Status Is Nothing, "", ", Status") & _
                            IIf(InfoID Is Nothing, "", ", InfoID") & _
                            IIf(Remarks Is Nothing, "", ", PJS.Remarks") & _
                            IIf(Type Is Nothing, "", ", Type")

        If Len(sql) > 0 Then
            ' ignore error, user will read the error msg if missing data found due to unavailable field
            On Error Resume Next

            ' Mid from position 3 removes the leading ", ". The job is matched in the join
            ' condition, and the project in the WHERE clause.
            sql = "SELECT TOP 1 " & Mid(sql, 3) & _
                    " FROM tblPJTProjects P INNER JOIN tblPJTProjectJobs PJS ON P.ProjectID = PJS.ProjectID AND Job = " & SQLQuotes(Job, DBType.DBStringN) & _
                    " WHERE P.ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN)
            Dim dt As New DataTable
            ' Under Resume Next, reading a column that was not selected raises an error that is
            ' skipped, so that output keeps its incoming value. Query errors are skipped the same
            ' way.
            If ExecSQLDR(sql, dt) > 0 Then
                Dim dr As DataRow = dt.Rows(0)
                Title = NZstr(dr.Item("Title"))
                ' The date is reformatted as "d MMM yyyy HH:mm:ss". CreatedBy and InfoID are
                ' converted through NZint, with 0 when empty.
                If IsDate(dr.Item("CreatedDate")) Then CreatedDate = Format(CDate(dr.Item("CreatedDate")), "d MMM yyyy HH:mm:ss")
                CreatedBy = NZint(dr.Item("CreatedBy"), 0)
                Status = NZstr(dr.Item("Status"))
                InfoID = NZint(dr.Item("InfoID"), 0)
                Remarks = NZstr(dr.Item("Remarks"))
                Type = NZstr(dr.Item("Type"))

                dr = Nothing
            End If
        Else
            strError &= "Fields must be initialized first before it can be used to retrieve data.<br>"
        End If

    End Sub

    Public Sub GetProjectJobDetails(ByVal ProjectID As String, ByVal ModName As String, ByVal Job As String, _
         Optional ByRef Title As String = Nothing, Optional ByRef CreatedDate As String = Nothing, Optional ByRef CreatedBy As String = Nothing, _
         Optional ByRef Status As String = Nothing, Optional ByRef InfoID As String = Nothing, Optional ByRef Remarks As String = Nothing, _
         Optional ByRef Type As String = Nothing, Optional ByRef CurrentAction As String = Nothing, Optional ByRef CurrentTask As String = Nothing, Optional ByRef CurrentTaskDate As String = Nothing, _
         Optional ByRef CurrentTaskRemarks As String = Nothing, Optional ByRef strError As String = Nothing)

        If HavePermission(ProjectID, ModName, Permission.View) Then
            ' CurrentAction, CurrentTask, CurrentTaskDate and CurrentTaskRemarks are not passed
            ' on, so they come back as the caller gave them.
            _GetProjectJobDetails(ProjectID, ModName, Job, Title, CreatedDate, CreatedBy, Status, InfoID, Remarks, Type, strError)
        Else
            strError &= "You do not have sufficient permission to view the record.<br>"
        End If

    End Sub

    Public Function GetProjectRoles2(ByVal ProjectID As String, ByVal ModName As String, Optional ByRef strError As String = Nothing) As DataTable
        If HavePermission(ProjectID, ModName, Permission.View) Then
            ' Job "" with GetAll True returns the project's roles across every job. When denied,
            ' the result is Nothing.
            GetProjectRoles2 = _GetProjectRoles(ProjectID, "", ModName, True, strError)
        Else
            strError &= "You do not have sufficient permission to view the record.<br>"
        End If
    End Function

    Public Function GetProjectJobRoles(ByVal ProjectID As String, ByVal Job As String, ByVal ModName As String, Optional ByVal GetAll As Boolean = True, Optional ByRef strError As String = Nothing) As DataTable
        If HavePermission(ProjectID, ModName, Permission.View) Then
            ' A named job returns that job's roles plus the root job's overview roles. Job "" with
            ' GetAll False limits the result to the root job.
            GetProjectJobRoles = _GetProjectRoles(ProjectID, Job, ModName, GetAll, strError)
        Else
            strError &= "You do not have sufficient permission to view the record.<br>"
        End If
    End Function

    Public Function GetProjectRolesRoleType(ByVal ProjectID As String, ByVal ModName As String, ByVal RoleID As Integer, Optional ByRef strError As String = Nothing) As String
        If HavePermission(ProjectID, ModName, Permission.View) Then
            ' This overload looks up the role type on the root job "".
            GetProjectRolesRoleType = _GetProjectRolesRoleType(ProjectID, "", ModName, RoleID, strError)
        Else
            strError &= "You do not have sufficient permission to view the record.<br>"
            GetProjectRolesRoleType = ""
        End If
    End Function

    Public Function GetProjectRolesRoleType(ByVal ProjectID As String, ByVal Job As String, ByVal ModName As String, ByVal RoleID As Integer, Optional ByRef strError As String = Nothing) As String
        If HavePermission(ProjectID, ModName, Permission.View) Then
            GetProjectRolesRoleType = _GetProjectRolesRoleType(ProjectID, Job, ModName, RoleID, strError)
        Else
            strError &= "You do not have sufficient permission to view the record.<br>"
            GetProjectRolesRoleType = ""
        End If
    End Function

    Public Function CreateNewProjectAutoID2(ByVal Title As String, _
                                                ByVal Client As String, _
                                                ByVal CRoleID As String, _
                                                ByVal Type As String, _
                                                Optional ByVal PhaseFirstStatus As iProject.FunnelType = iProject.FunnelType.Productions, _
                                                Optional ByVal TemplateID As String = "Default", _
                                                Optional ByVal EstValue As String = Nothing, _
                                                Optional ByVal DragOnSales As String = Nothing, _
                                                Optional ByVal EstSaleClosure As String = Nothing, _
                                                Optional ByVal Source As String = Nothing, _
                                                Optional ByVal EstSaleConfidence As String = Nothing, Optional ByRef strError As String = Nothing) As String
        If HaveTemplatePermission(TemplateID, Permission.Edit) Then
            ' The starting status is the first status of the chosen phase, dated now. The ID comes
            ' from the retrying auto-ID creator, and empty means failure.
            CreateNewProjectAutoID2 = _CreateNewProjectAutoID(Title, Client, CRoleID, Type, GetPhaseFirstStatus(PhaseFirstStatus), Format(Now, "d MMM yyyy HH:mm:ss"), TemplateID, EstValue, DragOnSales, EstSaleClosure, Source, EstSaleConfidence, strError)
        Else
            strError &= "You do not have sufficient permission to use that security template.<br>"
            CreateNewProjectAutoID2 = ""
        End If
    End Function

    Public Function DuplicateProject(ByVal ProjectID As String, Optional ByRef strError As String = Nothing) As String

        ' Edit permission on the source project is required; the copy gets a new ID and returns
        ' it, or "" on failure.
        If HavePermission(ProjectID, "iProject", Permission.Edit) Then
            DuplicateProject = _DuplicateProject(ProjectID, strError)
        Else
            strError &= "You do not have sufficient permission to duplicate this project.<br>"
            DuplicateProject = ""
        End If

    End Function

    Public Function UpdateProject5(ByVal ProjectID As String, Optional ByVal Title As String = Nothing, Optional ByVal Type As String = Nothing, Optional ByVal Client As String = Nothing, Optional ByVal CRoleID As String = Nothing, Optional ByVal Status As String = Nothing, Optional ByVal Remarks As String = Nothing, Optional ByVal InfoID As String = Nothing, Optional ByVal EstValue As String = Nothing, Optional ByVal DragOnSales As String = Nothing, Optional ByVal EstSaleClosure As String = Nothing, Optional ByVal Source As String = Nothing, Optional ByVal EstSaleConfidence As String = Nothing, Optional ByRef strError As String = Nothing) As Integer

        If HavePermission(ProjectID, "iProject", Permission.Edit) Then
            ' Project columns and status are updated first. The root job's Type is changed only
            ' when Type is given, and Remarks is applied only together with Type.
            UpdateProject5 = _UpdateProject2(ProjectID, Title, Status, InfoID, Client, CRoleID, EstValue, DragOnSales, EstSaleClosure, Source, EstSaleConfidence, strError)
            If Type IsNot Nothing Then
                _UpdateJob(ProjectID, "", Type, Remarks, strError)
            End If
        Else
            strError &= "You do not have sufficient permission to edit the record.<br>"
        End If
    End Function

    Public Function CreateProjectRole(ByVal ProjectID As String, ByVal Job As String, ByVal RoleID As Integer, ByVal RoleTypeKey As String, Optional ByRef strError As String = Nothing) As Boolean
        If HavePermission(ProjectID, "iProject", Permission.Edit) Then

            ' The e-mail step below is decided by the SendOnRoleAssigned lookup and by RoleTypeKey
            ' matching the ToRoleType lookup, not by the return value of this call.
            CreateProjectRole = _CreateProjectRole(ProjectID, Job, RoleID, RoleTypeKey, strError)

            Dim bSendEmail As Boolean = False
            Dim sql As String

            sql = "SELECT Description FROM tblPJTLookup WHERE LookupCat = 'EmailNotification' AND LookupKey ='SendOnRoleAssigned'"
            bSendEmail = NZBool(ExecSQLScalar(sql))

            If bSendEmail Then
                If RoleTypeKey = ExecSQLScalar("SELECT Description FROM tblPJTLookup WHERE LookupCat = 'EmailNotification' AND LookupKey ='ToRoleType'") Then

                    sql = "EXEC dbo.spPJT_SendEmailOnRoleAssigned " & SQLQuotes(ProjectID, DBType.DBStringN) & "," & _
                            SQLQuotes(RoleID, DBType.DBStringN)

                    ' The stored procedure sends the notification; its scalar result is not read.
                    ExecSQLScalar(sql)

                End If
            End If
        Else
            strError &= "You do not have sufficient permission to add another role to the record.<br>"
        End If
    End Function

    Public Function DeleteProjectRole(ByVal ProjectID As String, ByVal RoleID As Integer, ByVal Job As String, Optional ByRef strError As String = Nothing) As Integer
        If HavePermission(ProjectID, "iProject", Permission.Edit) Then
            ' Converts the procedure's Success flag into 1 or 0. RoleTypeKey is passed as empty.
            If _DeleteProjectRole(ProjectID, Job, RoleID, "", strError) Then Return 1
            Return 0
        Else
            strError &= "You do not have sufficient permission to remove role from the record.<br>"
        End If
    End Function

    '** to maintain the role type in tblPJTLookup
    ''' You are not allowed to update or delete RoleType in ProjectRoles.
    Public Function CreateRoleType(ByVal RoleType As String, ByVal Description As String, Optional DispOrder As Integer = 1, Optional ByRef strError As String = Nothing) As Integer
        ' Role-type and role-module maintenance below does no permission check at this level.
        CreateRoleType = _CreateRoleType(RoleType, Description, DispOrder, strError)
    End Function

    Public Function DeleteRoleType(ByVal RoleType As String, Optional ByRef strError As String = Nothing) As Integer
        DeleteRoleType = _DeleteRoleType(RoleType, strError)
    End Function

    Public Function CreateRoleModule(ByVal ModName As String, ByVal RoleType As String, Optional ByRef strError As String = Nothing) As Integer
        CreateRoleModule = _CreateRoleModule(ModName, RoleType, strError)
    End Function

    Public Function DeleteRoleModule(ByVal ModName As String, Optional ByRef strError As String = Nothing) As Integer
        DeleteRoleModule = _DeleteRoleModule(ModName, strError)
    End Function

    Public Function CreateJob(ByVal ProjectID As String, Optional ByVal Job As String = "", Optional ByVal Type As String = Nothing, Optional ByRef strError As String = Nothing) As Integer
        If HavePermission(ProjectID, "iProject", Permission.Edit) Then
            ' Empty Job is the root job that every project gets on creation; other names add
            ' further jobs.
            CreateJob = _CreateJob(ProjectID, Job, Type, strError)
        Else
            strError &= "You do not have sufficient permission to create a job for the record.<br>"
        End If
    End Function

    Public Function UpdateJob(ByVal ProjectID As String, ByVal Job As String, Optional ByVal Type As String = Nothing, Optional ByVal Remarks As String = Nothing, Optional ByVal LogID As String = Nothing, Optional ByRef StrError As String = Nothing) As Integer
        If HavePermission(ProjectID, "iProject", Permission.Edit) Then
            ' LogID is accepted but not passed on.
            UpdateJob = _UpdateJob(ProjectID, Job, Type, Remarks, StrError)
        Else
            StrError &= "You do not have sufficient permission to update the job for the record.<br>"
        End If
    End Function

    Public Function DeleteJob(ByVal ProjectID As String, ByVal Job As String, Optional ByRef strError As String = Nothing) As Integer
        If HavePermission(ProjectID, "iProject", Permission.Edit) Then
            DeleteJob = _DeleteJob(ProjectID, Job, strError)
        Else
            strError &= "You do not have sufficient permission to delete the job for the record.<br>"
        End If
    End Function

    Public Function DuplicateJob(ByVal ProjectID As String, ByVal srcJS As String, ByVal targetJS As String, Optional ByRef strError As String = Nothing) As Integer
        If HavePermission(ProjectID, "iProject", Permission.Edit) Then
            DuplicateJob = _DuplicateJob(ProjectID, srcJS, targetJS, strError)
        Else
            strError &= "You do not have sufficient permission to duplicate a job for the record.<br>"
        End If
    End Function

    Public Sub GetJobDetails(ByVal ProjectID As String, ByVal Job As String, ByVal ModName As String, ByRef Type As String, ByRef Remarks As String, Optional ByRef strError As String = Nothing)
        ' Reading job details requires Edit, not View, permission.
        If HavePermission(ProjectID, "iProject", Permission.Edit) Then
            _GetJobDetails(ProjectID, Job, ModName, Type, Remarks)
        Else
            strError &= "You do not have sufficient permission to view the job for the record.<br>"
        End If
    End Sub

    Public Function GetOverviewRoleTypeKey() As DataTable
        GetOverviewRoleTypeKey = _GetOverviewRoleTypeKey()
    End Function

    Public Function ChangeStatus(ByVal ProjectID As String, ByVal Status As String, ByVal DateEffFrom As Date, Optional ByVal Current As Boolean = True, Optional ByVal Remarks As String = "", Optional ByRef strError As String = Nothing) As Boolean
        If HavePermission(ProjectID, "iProject", Permission.Edit) Then
            ' DateEffFrom is a Date, so callers passing text rely on Visual Basic converting it.
            ChangeStatus = _ChangeStatus(ProjectID, Status, DateEffFrom, Current, Remarks, strError)
        Else
            strError &= "<li>You do not have sufficient permission to edit the status for the record.</li>"
        End If
    End Function

    Public Function SetStatusCurrent(ByVal ProjectID As String, ByVal LogID As Integer, Optional ByRef strError As String = Nothing) As Integer
        If HavePermission(ProjectID, "iProject", Permission.Edit) Then
            SetStatusCurrent = _SetStatusCurrent(ProjectID, LogID, strError)
        Else
            strError &= "You do not have sufficient permission to edit the status for the record.<br>"
        End If
    End Function

    Public Function DeleteStatus(ByVal ProjectID As String, ByVal LogID As Integer, Optional ByRef strError As String = Nothing) As Integer
        If HavePermission(ProjectID, "iProject", Permission.Edit) Then
            DeleteStatus = _DeleteStatus(ProjectID, LogID, strError)
        Else
            strError &= "You do not have sufficient permission to delete the status for the record.<br>"
        End If
    End Function

    Public Function UpdateProjectData(ByVal ProjectID As String, ByVal FieldName As String, ByVal FieldData As String, Optional ByVal Job As String = "", Optional ByRef strError As String = Nothing) As Integer
        ' Gated by field permission on FieldName, not by permission on the project.
        If HaveFieldPermission(FieldName, Permission.Edit) Then
            UpdateProjectData = _UpdateProjectData(ProjectID, FieldName, Job, FieldData, strError)
        Else
            strError &= "You do not have sufficient permission to edit the field.<br>"
        End If
    End Function

    Private Function GetPhaseFirstStatus(ByVal Phase As iProject.FunnelType) As String
        Dim strSQL As String = String.Empty

        ' Picks the status with the lowest DispOrder. Productions limits the search to DispOrder
        ' >= 0; Sales and All search every status, so they pick a negative one when any exists.
        strSQL = "SELECT TOP 1 LookupKey FROM tblPJTLookup WHERE LookupCat = 'Status' " & IIf(Phase = iProject.FunnelType.Productions, "AND DispOrder >= 0 ", "") & _
            "ORDER BY DispOrder"

        GetPhaseFirstStatus = NZstr(ExecSQLScalar(strSQL))

        ' Level 0, so the query is logged whenever DebugLevel is 0 or more.
        FileLog2("iProject", "GetPhaseFirstStatus", "Sql: " & strSQL, 0)

    End Function

    Private Function _CreateNewProjectAutoID(ByVal Title As String, _
                                                ByVal Client As String, _
                                                ByVal CRoleID As String, _
                                                ByVal Type As String, _
                                                ByVal Status As String, _
                                                ByVal StatusDate As String, _
                                                ByVal TemplateID As String, _
                                                ByVal EstValue As String, _
                                                ByVal DragOnSales As String, _
                                                ByVal EstSaleClosure As String, _
                                                ByVal Source As String, _
                                                ByVal EstSaleConfidence As String, Optional ByRef strError As String = Nothing) As String

        _CreateNewProjectAutoID = ""
        Dim NewProjectID As String

        Dim c, r As Integer
        ' Makes up to 6 attempts. From the second attempt on it first sleeps a random time below c
        ' seconds (Rnd is under 1), so concurrent creators that drew the same next ID spread out;
        ' on the third attempt c is 2, so the wait is under 2 seconds.
        Do

            If c > 0 Then
                Try
                    Threading.Thread.Sleep(c * Rnd() * 1000)
                Catch ex As Exception

                End Try
            End If

            NewProjectID = GetNextProjectID(Now, Type, CRoleID)
            c += 1
            r = _CreateNewProject3(NewProjectID, Title, Type, Status, StatusDate, Client, CRoleID, TemplateID, EstValue, DragOnSales, EstSaleClosure, Source, EstSaleConfidence, strError)
            ' -3: the project row exists and only its security failed, so another ID would make another project.
        Loop Until r > 0 Or r = -3 Or c >= 6

        ' Both exhausted attempts and -3 land here: strError gets the message and no ID is
        ' returned.
        If r <= 0 Then
            strError &= "Error creating project record.<br>"
        Else
            _CreateNewProjectAutoID = NewProjectID
        End If

    End Function

    Private Function _DuplicateProject(ByVal ProjectID As String, ByRef strError As String) As String

        _DuplicateProject = ""
        Dim NewProjectID As String
        Dim c, r As Integer

        ' get project type and CRoleID
        Dim sqlPJT As String = "SELECT PJ.Type, P.CRoleID FROM tblPJTProjects P INNER JOIN tblPJTProjectJobs PJ ON P.ProjectID = PJ.ProjectID AND PJ.Job = '' AND P.ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN)
        Dim dt As New DataTable
        ' No row means the project or its root job is missing.
        If ExecSQLDR(sqlPJT, dt) = 0 Then
            strError &= "Project does not exists.<br>"
            Return ""
        End If

        Dim PrjType As String = NZstr(dt.Rows(0).Item("Type"), "")
        Dim CRoleID As Integer = NZint(dt.Rows(0).Item("CRoleID"), 0)

        ' The copy restarts at the first status of all phases instead of copying the source's
        ' status history.
        Dim StatusFirst As String = GetPhaseFirstStatus(iProject.FunnelType.All) ' get the first status of all status.
        Dim StatusDate As String = Format(Now, "d MMM yyyy HH:mm:ss")

        Do
            If c > 0 Then
                Try
                    Threading.Thread.Sleep(c * Rnd() * 1000)
                Catch ex As Exception

                End Try
            End If

            NewProjectID = GetNextProjectID(Now, PrjType, CRoleID)
            c += 1
            ' A single batch copies the project row, every job, role, data row and security row
            ' under the new ID. The creator is set to the current login.
            sqlPJT = "INSERT INTO tblPJTProjects (ProjectID, Title, EstValue, DragOnSales, EstSaleClosure, Source, EstSaleConfidence, CRoleID, Client, CreatedBy) " & _
                "SELECT " & SQLQuotes(NewProjectID, DBType.DBStringN) & ", Title, EstValue, DragOnSales, EstSaleClosure, Source, EstSaleConfidence, CRoleID, Client, " & _
                Main.GetCurrentLoginID() & " FROM tblPJTProjects WHERE ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN) & ";" & _
                "INSERT INTO tblPJTProjectJobs (ProjectID, Job, Remarks, Type, CurrentAction) " & _
                "SELECT " & SQLQuotes(NewProjectID, DBType.DBStringN) & ", Job, Remarks, Type, CurrentAction FROM tblPJTProjectJobs WHERE ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN) & ";" & _
                "INSERT INTO tblPJTProjectRoles (ProjectID, RoleID, RoleType, Job) " & _
                "SELECT " & SQLQuotes(NewProjectID, DBType.DBStringN) & ", RoleID, RoleType, Job FROM tblPJTProjectRoles WHERE ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN) & ";" & _
                "INSERT INTO tblPJTProjectData (ProjectID, FieldName, Job, FieldData, CreatedBy) " & _
                "SELECT " & SQLQuotes(NewProjectID, DBType.DBStringN) & ", FieldName, Job, FieldData, " & Main.GetCurrentLoginID() & " FROM tblPJTProjectData WHERE ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN) & ";" & _
                "INSERT INTO tblPJTProjectSecurity (ProjectID, ModName, Permission, Target) " & _
                "SELECT " & SQLQuotes(NewProjectID, DBType.DBStringN) & ", ModName, Permission, Target FROM tblPJTProjectSecurity WHERE ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN)

            ' Any positive row count counts as success, and the loop retries with a fresh ID
            ' otherwise, up to 6 attempts with the same random back-off as
            ' _CreateNewProjectAutoID.
            r = ExecSQLNonQuery(sqlPJT)
        Loop Until r > 0 Or c >= 6

        If r <= 0 Then
            strError &= "Error creating project record.<br>"
        Else
            _DuplicateProject = NewProjectID
            ' The status is set only after the copy succeeds, through the permission-checked
            ' ChangeStatus.
            ChangeStatus(NewProjectID, StatusFirst, StatusDate, , , strError)

        End If

    End Function

    Private Function _UpdateProject2(ByVal ProjectID As String, ByVal Title As String, ByVal Status As String, ByVal InfoID As String, ByVal Client As String, ByVal CRoleID As String, ByVal EstValue As String, ByVal DragOnSales As String, ByVal EstSaleClosure As String, ByVal Source As String, ByVal EstSaleConfidence As String, Optional ByRef strError As String = Nothing) As Integer
        Dim sqlupd As String
        Dim sql As String

        ' Only arguments that are not Nothing become SET items. Title needs a non-empty value. ""
        ' for Client or Source stores NULL, and values failing IsNumeric or IsDate store NULL.
        sqlupd = IIf(Len(Title) > 0, ", Title = " & SQLQuotes(Title, DBType.DBStringN), "") & _
            IIf(InfoID Is Nothing, "", ", InfoID = " & IIf(IsNumeric(InfoID), InfoID, "NULL")) & _
            IIf(Client Is Nothing, "", ", Client = " & IIf(Client = "", "NULL", SQLQuotes(Client, DBType.DBStringN))) & _
            IIf(CRoleID Is Nothing, "", ", CRoleID = " & IIf(IsNumeric(CRoleID), CRoleID, "NULL")) & _
            IIf(EstValue Is Nothing, "", " , EstValue = " & IIf(IsNumeric(EstValue), EstValue, "NULL")) & _
            IIf(DragOnSales Is Nothing, "", " , DragOnSales = " & IIf(IsNumeric(DragOnSales), DragOnSales, "NULL")) & _
            IIf(EstSaleClosure Is Nothing, "", ",  EstSaleClosure = " & IIf(IsDate(EstSaleClosure), SQLQuotes(EstSaleClosure, DBType.DBDateTime), "NULL")) & _
            IIf(Source Is Nothing, "", ", Source = " & IIf(Source = "", "NULL", SQLQuotes(Source, DBType.DBStringN))) & _
            IIf(EstSaleConfidence Is Nothing, "", ", EstSaleConfidence = " & IIf(IsNumeric(EstSaleConfidence), EstSaleConfidence, "NULL"))

        ' Mid from position 3 removes the leading comma. For example, only Title "X" gives SET
        ' Title = quoted X.
        If Len(sqlupd) > 2 Then
            sql = "UPDATE tblPJTProjects SET " & Mid(sqlupd, 3) & _
                    " WHERE ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN)

            _UpdateProject2 = ExecSQLNonQuery(sql)
        Else
            ' A status alone has no column to set here: it goes on to ChangeStatus below.
            _UpdateProject2 = IIf(Status Is Nothing, 0, 1)
        End If

        ' 0 means nothing was updated. A positive count then applies Status, dated today with no
        ' time, and the result becomes 1 or 0 from ChangeStatus.
        Select Case _UpdateProject2
            Case 0
                strError &= "Error updating tblPJTProjects."
            Case Is > 0
                If Status IsNot Nothing Then
                    _UpdateProject2 = IIf(ChangeStatus(ProjectID, Status, Format(Now, "d MMM yyyy"), , , strError), 1, 0)
                End If
        End Select

    End Function

    Friend Function GetRelativeFilePathForProjectID(ByVal ProjectID As String, Optional ByVal Param2 As String = "") As String
        ' calls fnPJT_GetProjectFilePath to return the relative file path for a project ID
        ' path may be altered by Param2
        If Len(PJTFileDir) <= 0 Or PJTFileRootID <= 0 Then Return ""
        Dim sql As String = ""
        sql = "SELECT dbo.fnPJT_GetProjectFilePath(" & _
            SQLQuotes(ProjectID, DBType.DBStringN) & "," & _
            SQLQuotes(Param2, DBType.DBStringN) & ");"
        ' The database function builds the relative path; Param2 is handed to it unchanged.
        Return ExecSQLScalar(sql)
    End Function

    Friend Function GetFilePathForProjectID(ByVal ProjectID As String, Optional ByVal PrePendRelativeURL As String = "../", Optional ByVal Param2 As String = "") As String
        ' assumes GetRelativeFilePathForProjectID(ProjectID As String) correctly sets the file system relative path
        If Len(PJTFileDir) <= 0 Then
            ExecSQLNonQuery("INSERT INTO tblPJTLookup (LookupCat,LookupKey,Description) VALUES ('PJTConfig','PJTDir','\Projects')")
            PJTFileDir = GetLookupDesc("PJTConfig", "PJTDir")
        End If
        If PJTFileRootID <= 0 Then
            ExecSQLNonQuery("INSERT INTO tblPJTLookup (LookupCat,LookupKey,Description) VALUES ('PJTConfig','PJTDirRootID','1')")
            PJTFileRootID = NZint(GetLookupDesc("PJTConfig", "PJTDirRootID"), 0)
        End If
        If Len(PJTFileDir) <= 0 Or PJTFileRootID <= 0 Then Return ""
        Dim RelativeFilePath As String = GetRelativeFilePathForProjectID(ProjectID, Param2)
        If Len(RelativeFilePath) <= 0 Then Return ""
        ' Example: prefix "../", root ID 1 and path A/B give
        ' ../iFM/file_manager_embed.htm?RootID=1&Path=A%2fB&Embed=1&BuildPath=1.
        Return PrePendRelativeURL & "iFM/file_manager_embed.htm?RootID=" & PJTFileRootID & "&Path=" & System.Web.HttpUtility.UrlEncode(RelativeFilePath) & "&Embed=1&BuildPath=1"
    End Function

    Private Function _GetProjectRoles(ByVal ProjectID As String, ByVal Job As String, ByVal ModName As String, ByVal GetAll As Boolean, ByRef strError As String) As DataTable
        Dim sql As String
        Dim dt As DataTable

        ' Job "" with GetAll True returns every job's roles. GetAll False, or a named job, filters
        ' on that job. A named job also gets the root job's overview role types through UNION ALL.
        ' Rows are ordered primary contacts first, then Client, then role type and organisation.
        sql = "SELECT * FROM (SELECT ProjectID, RoleID, PersonID, DisplayName, Organisation, RoleType, RoleTypeKey, PriContact FROM vwPJTProjectRoles WHERE ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN) & _
            IIf(Job <> "" Or GetAll = False, " AND Job = " & SQLQuotes(Job, DBType.DBStringN) & _
                    IIf(Job <> "", " UNION ALL SELECT ProjectID, RoleID, PersonID, DisplayName, Organisation, RoleType, RoleTypeKey, PriContact FROM vwPJTProjectRoles INNER JOIN tblPJTLookup ON LookupCat = 'RTypeOverview' AND LookupKey = RoleTypeKey WHERE ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN) & " AND Job = N''", ""), "") & _
                ") R ORDER BY PriContact DESC, CASE WHEN RoleTypeKey = 'Client' THEN 0 ELSE 1 END, RoleType, Organisation"

        dt = New DataTable
        ' An empty result is reported as an error, but the empty table is still returned.
        If ExecSQLDR(sql, dt) = 0 Then
            strError &= "Error retrieving tblPJTProjectRoles records.<br>"
        End If

        Return dt

    End Function

    Private Function _GetProjectRolesRoleType(ByVal ProjectID As String, ByVal Job As String, ByVal ModName As String, ByVal RoleID As Integer, ByRef strError As String) As String

        Dim sql As String

        sql = "SELECT RoleType FROM vwPJTProjectRoles WHERE ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN) & _
            " AND Job = " & SQLQuotes(Job, DBType.DBStringN) & _
            " AND RoleID = " & RoleID

        ' An empty role type is reported the same way as a missing row.
        _GetProjectRolesRoleType = NZstr(ExecSQLScalar(sql))

        If Len(_GetProjectRolesRoleType) = 0 Then
            strError &= "Error retrieving vwPJTProjectRoles records.<br>"
        End If

    End Function

    Private Function _CreateProjectRole(ByVal ProjectID As String, ByVal Job As String, ByVal RoleID As Integer, ByVal RoleTypeKey As String, ByRef strError As String) As Boolean

        ' show rolename in the overview only
        Job = IIf(GetOverviewRoleTypeKey().Select("RoleTypeKey = " & SQLQuotes(RoleTypeKey, DBType.DBString)).Length = 0, Job, "")

        Dim dt As DataTable
        Dim sql As String

        ' The procedure's OUTPUT parameters are selected back as one row; ReturnMsg goes to
        ' strError and Success becomes the result.
        sql = "DECLARE @Success bit,@ReturnMsg nvarchar(500); EXEC dbo.spPJT_AddProjectPersonRole " & SQLQuotes(ProjectID, DBType.DBStringN) & "," & _
                        Main.GetCurrentLoginID & "," & SQLQuotes(Job, DBType.DBStringN) & ", " & RoleID & "," & SQLQuotes(RoleTypeKey, DBType.DBStringN) & _
                        ",@Success OUTPUT,@ReturnMsg OUTPUT; SELECT @Success AS Success,@ReturnMsg AS ReturnMsg;"

        dt = Nothing
        If ExecSQLDR(sql, dt) > 0 Then
            strError &= NZstr(dt.Rows(0).Item("ReturnMsg"))
            Return (NZint(dt.Rows(0).Item("Success"), 0) <> 0)
        End If

        ' No row from the batch counts as failure.
        Return False

    End Function

    Private Function _DeleteProjectRole(ByVal ProjectID As String, ByVal Job As String, ByVal RoleID As Integer, ByVal RoleTypeKey As String, ByRef strError As String) As Boolean
        Dim dt As DataTable
        Dim sql As String

        ' Same OUTPUT-parameter pattern as _CreateProjectRole.
        sql = "DECLARE @Success bit,@ReturnMsg nvarchar(500); EXEC dbo.spPJT_DelProjectPersonRole " & SQLQuotes(ProjectID, DBType.DBStringN) & "," & _
                Main.GetCurrentLoginID & "," & SQLQuotes(Job, DBType.DBStringN) & ", " & RoleID & "," & SQLQuotes(RoleTypeKey, DBType.DBStringN) & _
                ",@Success OUTPUT,@ReturnMsg OUTPUT; SELECT @Success AS Success,@ReturnMsg AS ReturnMsg;"

        dt = Nothing

        If ExecSQLDR(sql, dt) > 0 Then
            strError &= NZstr(dt.Rows(0).Item("ReturnMsg"))
            Return (NZint(dt.Rows(0).Item("Success"), 0) <> 0)
        End If

        Return False

    End Function

    Private Function _CreateRoleType(ByVal RoleType As String, ByVal Description As String, ByVal DispOrder As Integer, ByRef strError As String) As Integer
        Dim sql As String

        ' The INSERT runs only when the key is not yet in category RType; the code treats -1 as
        ' that guard having skipped it.
        sql = "IF NOT EXISTS (SELECT LookupKey FROM tblPJTLookup WHERE LookupCat = 'RType' AND LookupKey = " & SQLQuotes(RoleType, DBType.DBStringN) & _
              ") INSERT INTO tblPJTLookup (LookupCat, LookupKey, Description, DispOrder) VALUES('RType', " & _
                    SQLQuotes(RoleType, DBType.DBStringN) & ", " & SQLQuotes(Description, DBType.DBStringN) & ", " & DispOrder & ")"
        _CreateRoleType = ExecSQLNonQuery(sql)

        Select Case _CreateRoleType
            Case 0
                strError &= "Error inserting records into tblPJTLookup."
            Case -1
                strError &= "RoleType already exist."
        End Select

    End Function

    Private Function _DeleteRoleType(ByVal RoleType As String, ByRef strError As String) As Integer
        Dim sql As String

        ' Deletion is refused while any project role uses the type or any RTypeModule row maps to
        ' it.
        sql = "IF (NOT EXISTS (SELECT RoleID FROM tblPJTProjectRoles WHERE RoleType = " & SQLQuotes(RoleType, DBType.DBStringN) & _
        ") AND NOT EXISTS (SELECT LookupKey FROM tblPJTLookup WHERE LookupCat = 'RTypeModule' AND Description = " & SQLQuotes(RoleType, DBType.DBStringN) & _
        ")) DELETE FROM tblPJTLookup WHERE LookupKey = " & SQLQuotes(RoleType, DBType.DBStringN) & " AND LookupCat = 'RType'"
        _DeleteRoleType = ExecSQLNonQuery(sql)

        Select Case _DeleteRoleType
            Case 0
                strError &= "Error deleting records from tblPJTLookup."
            Case -1
                strError &= "RoleType still in used by other ProjectRoles or RTypeModules."
        End Select

    End Function

    Private Function _CreateRoleModule(ByVal ModName As String, ByVal RoleType As String, ByRef strError As String) As Integer

        Dim sql As String

        ' Each module maps to one role type, with ModName as the key. The insert needs the module
        ' to be unmapped and the role type to exist.
        sql = "IF (NOT EXISTS (SELECT LookupKey FROM tblPJTLookup WHERE LookupCat = 'RTypeModule' AND LookupKey = " & SQLQuotes(ModName, DBType.DBStringN) & _
        ") AND EXISTS (SELECT LookupKey FROM tblPJTLookup WHERE LookupCat = 'RType' AND LookupKey = " & SQLQuotes(RoleType, DBType.DBStringN) & _
        ")) INSERT INTO tblPJTLookup (LookupCat, LookupKey, Description) VALUES('RTypeModule', " & SQLQuotes(ModName, DBType.DBStringN) & ", " & _
        SQLQuotes(RoleType, DBType.DBStringN) & ")"
        _CreateRoleModule = ExecSQLNonQuery(sql)

        Select Case _CreateRoleModule
            Case 0
                strError &= "Error inserting records into tblPJTLookup."
            Case -1
                strError &= "RoleModule already exist or RoleType does not exist."
        End Select

    End Function

    Private Function _DeleteRoleModule(ByVal ModName As String, ByRef strError As String) As Integer
        Dim sql As String

        sql = "DELETE FROM tblPJTLookup WHERE LookupCat = 'RTypeModule' AND LookupKey = " & SQLQuotes(ModName, DBType.DBStringN)
        _DeleteRoleModule = ExecSQLNonQuery(sql)

        ' 0 rows, including a module that was never mapped, is reported as an error.
        If _DeleteRoleModule = 0 Then
            strError &= "Error deleting records from tblPJTLookup."
        End If

    End Function

    ' return the list of rolekey need to display its rolename/type instead of the roletitle in the overview page
    Private Function _GetOverviewRoleTypeKey() As DataTable

        Dim sql As String
        Dim dt As DataTable
        ' Returns RoleTypeKey and PickerType columns; the table is queried afresh on each call.
        sql = "SELECT LookupKey AS RoleTypeKey, Description as PickerType FROM tblPJTLookup WHERE LookupCat = N'RTypeOverview'"

        dt = New DataTable
        ExecSQLDR(sql, dt)

        Return dt

    End Function

    Private Function _CreateJob(ByVal ProjectID As String, ByVal Job As String, ByVal Type As String, ByRef strError As String) As Integer
        Dim sql As String

        ' Three guards: the project exists, the job is new, and the type is a registered
        ' ProjectType. The -1 message therefore names all three possible causes.
        sql = "IF EXISTS (SELECT ProjectID FROM tblPJTProjects WHERE ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN) & _
                ") AND NOT EXISTS (SELECT Job FROM tblPJTProjectJobs WHERE ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN) & _
                    " AND Job = " & SQLQuotes(Job, DBType.DBStringN) & _
                ") AND EXISTS (SELECT LookupKey FROM tblPJTLookup WHERE LookupCat = 'ProjectType' AND LookupKey = " & SQLQuotes(Type, DBType.DBStringN) & _
                ") INSERT INTO tblPJTProjectJobs (ProjectID, Job, Type) VALUES (" & _
                SQLQuotes(ProjectID, DBType.DBStringN) & " , " & SQLQuotes(Job, DBType.DBStringN) & ", " & IIf(Type Is Nothing, "null", SQLQuotes(Type, DBType.DBStringN)) & ");"

        _CreateJob = ExecSQLNonQuery(sql)
        Select Case _CreateJob
            Case 0
                strError &= "Error: Inserting record into tblPJTProjectJobs failed."
            Case -1
                strError &= "Error: Project does not exist, Project type does not exist or Job already exists."
        End Select

    End Function

    Private Function _UpdateJob(ByVal ProjectID As String, ByVal Job As String, ByVal Type As String, ByVal Remarks As String, ByRef strError As String) As Integer

        Dim sqlset As String = String.Empty
        Dim sql As String

        If Remarks IsNot Nothing Then
            AddUpdField(sqlset, Remarks, "Remarks", DBType.DBStringN)
        End If

        If Type IsNot Nothing Then
            AddUpdField(sqlset, Type, "Type", DBType.DBStringN)
        End If

        ' Given a Type, the update runs only if that type is registered. Remarks without Type
        ' updates unconditionally.
        sql = IIf(Type Is Nothing, "", "IF EXISTS (SELECT LookupKey FROM tblPJTLookup WHERE LookupCat = 'ProjectType' AND LookupKey = " & SQLQuotes(Type, DBType.DBStringN) & ") ") & _
                    "UPDATE tblPJTProjectJobs SET " & sqlset & " WHERE ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN) & _
                    " AND Job = " & SQLQuotes(Job, DBType.DBStringN)

        ' With nothing to set, no SQL runs and the result is 0 with no message.
        If Len(sqlset) > 0 Then

            _UpdateJob = ExecSQLNonQuery(sql)
            Select Case _UpdateJob
                Case 0
                    strError &= "Project Job not found"
                Case -1
                    strError &= "Project type does not exist."
                Case Else
                    If Type IsNot Nothing Then
                        ' After a type change, the job's field rows are reconciled with the new
                        ' type's field list.
                        _ReplaceProjectTypeFields(ProjectID, Job, Type)
                    End If
            End Select

        End If

    End Function

    Private Function _DeleteJob(ByVal ProjectID As String, ByVal Job As String, ByRef strError As String) As Integer

        Dim sql As String

        ' A job is deleted only when no roles are attached; -1 means the guard skipped it.
        sql = "IF NOT EXISTS (SELECT RoleID FROM tblPJTProjectRoles WHERE ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN) & _
                " AND Job = " & SQLQuotes(Job, DBType.DBStringN) & " )" & _
                " DELETE FROM tblPJTProjectJobs WHERE ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN) & _
                " AND Job = " & SQLQuotes(Job, DBType.DBStringN)
        _DeleteJob = ExecSQLNonQuery(sql)

        Select Case _DeleteJob
            Case 0 : strError &= "Error in deleting Job"
            Case -1 : strError &= "This job cannot be deleted now as there are roles still attached. Please remove all roles to delete."
        End Select

    End Function


    Private Function _DuplicateJob(ByVal ProjectID As String, ByVal srcJS As String, ByVal targetJS As String, ByRef strError As String) As Integer

        Dim SQLstr As String
        Dim strType As String = Nothing

        ' Only the source job's Type is read; Nothing is passed for Remarks.
        _GetJobDetails(ProjectID, srcJS, "iProject", strType, Nothing)
        ' Goes through the public CreateJob, so Edit permission is checked again for the target
        ' job.
        _DuplicateJob = CreateJob(ProjectID, targetJS, strType)
        ' Copies the source job's roles except overview role types, which live on the root job.
        SQLstr = "INSERT INTO tblPJTProjectRoles (ProjectID, RoleID, Job, Description, RoleType) SELECT ProjectID, RoleID, " & _
                    SQLQuotes(targetJS, DBType.DBStringN) & ", Description, RoleType FROM tblPJTProjectRoles WHERE ProjectID = " & _
                    SQLQuotes(ProjectID, DBType.DBStringN) & " AND Job = " & SQLQuotes(srcJS, DBType.DBStringN) & _
                    " AND RoleType NOT IN (SELECT LookupKey FROM tblPJTLookup WHERE LookupCat = N'RTypeOverview'); "

        ' The result adds the job-creation result and the copied role count. For example, a
        ' created job with 2 roles gives 3; only a total of 0 is reported.
        _DuplicateJob += ExecSQLNonQuery(SQLstr)

        Select Case _DuplicateJob
            Case 0 : strError &= "Error in duplicating job."
        End Select

    End Function

    Private Sub _GetJobDetails(ByVal ProjectID As String, ByVal Job As String, ByVal ModName As String, ByRef Type As String, ByRef Remarks As String)

        Dim sql As String

        sql = "SELECT js.Remarks, js.Type FROM tblPJTProjectJobs js WHERE ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN) & " AND Job = " & SQLQuotes(Job, DBType.DBStringN)
        Dim dt As DataTable = Nothing
        ' With no matching job, Type and Remarks keep their incoming values.
        If ExecSQLDR(sql, dt) > 0 Then
            Dim dr As DataRow = dt.Rows(0)
            Remarks = NZstr(dr.Item("Remarks"))
            Type = NZstr(dr.Item("Type"))
            dr = Nothing
        End If

    End Sub

    '** Warning!! scenarios that may cause problem if setting enddate not added
    Private Function _ChangeStatus(ByVal ProjectID As String, ByVal Status As String, ByVal DateEffFrom As Date, ByVal Current As Boolean, ByVal Remarks As String, ByRef strError As String) As Boolean

        Dim sql As String
        ' The stored procedure records the status with its effective date. The Current flag is
        ' passed as 1 or 0.
        sql = "DECLARE @Success bit,@ReturnMsg nvarchar(500); EXEC dbo.spPJT_UpdateProjectStatus " & SQLQuotes(ProjectID, DBType.DBStringN) & "," & Main.GetCurrentLoginID & "," & SQLQuotes(Status, DBType.DBStringN) & _
                ", " & SQLQuotes(DateEffFrom, DBType.DBDateTime) & "," & IIf(Current, "1", "0") & "," & SQLQuotes(Remarks, DBType.DBStringN) & _
                    ",@Success OUTPUT,@ReturnMsg OUTPUT; SELECT @Success AS Success,@ReturnMsg AS ReturnMsg;"

        Dim dt As DataTable = Nothing
        If ExecSQLDR(sql, dt) > 0 Then
            strError &= NZstr(dt.Rows(0).Item("ReturnMsg"))
            ' A notification is sent only after a successful change and only when the
            ' SendOnStatusChanged lookup is true.
            If NZint(dt.Rows(0).Item("Success"), 0) <> 0 Then  'send email if status changed is successfully
                Dim bSendEmail As Boolean = False

                sql = "SELECT Description FROM tblPJTLookup WHERE LookupCat = 'EmailNotification' AND LookupKey ='SendOnStatusChanged'"
                bSendEmail = NZBool(ExecSQLScalar(sql))

                If bSendEmail Then
                    sql = "EXEC [dbo].[spPJT_SendEmailOnStatusChanged] " & SQLQuotes(ProjectID, DBType.DBStringN) & "," & SQLQuotes(Status, DBType.DBStringN)
                    ExecSQLScalar(sql)
                End If
            End If
            Return NZint(dt.Rows(0).Item("Success"), 0) <> 0
        End If

        Return False

    End Function

    Private Function _SetStatusCurrent(ByVal ProjectID As String, ByVal LogID As String, ByRef strError As String) As Integer
        Dim sql As String

        ' Copies the status and effective date of the chosen log row onto the project; 0 rows
        ' means that log row is not this project's.
        sql = "UPDATE tblPJTProjects SET Status = SL.Status, StatusDate = SL.DateEffFrom" & _
                " FROM tblPJTProjects P INNER JOIN tblPJTStatusLog SL ON" & _
                    " P.ProjectID = SL.ProjectID AND SL.LogID = " & LogID & " AND P.ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN)

        _SetStatusCurrent = ExecSQLNonQuery(sql)

        If _SetStatusCurrent = 0 Then
            strError &= "Error updating project with latest status.<br>"
        End If

    End Function

    Private Function _DeleteStatus(ByVal ProjectID As String, ByVal LogID As String, ByRef strError As String) As Integer

        Dim sql As String

        ' Refused when the log row matches the project's current status and date. -1 reports that
        ' guard.
        sql = "IF NOT EXISTS (SELECT P.ProjectID FROM tblPJTProjects P INNER JOIN tblPJTStatusLog SL ON" & _
                " P.ProjectID = SL.ProjectID AND P.ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN) & " AND SL.LogID = " & LogID & " AND P.Status = SL.Status AND P.StatusDate = SL.DateEffFrom)" & _
                " DELETE FROM tblPJTStatusLog WHERE LogID = " & LogID

        _DeleteStatus = ExecSQLNonQuery(sql)

        Select Case _DeleteStatus
            Case 0
                strError &= "Error deleting status.<br>"
            Case -1
                strError &= "Cannot delete current status.<br>"
        End Select

    End Function

    ' insert MUST need ProjectID,FieldName,FieldData
    ' Update MUST need ProjectID,FieldName
    Private Function _UpdateProjectData(ByVal ProjectID As String, ByVal FieldName As String, ByVal Job As String, ByVal FieldData As String, Optional ByRef strErr As String = "") As Integer
        Dim sqlset As String
        Dim sql As String

        sqlset = String.Empty

        ' When FieldData is Nothing, only the ModifiedBy and ModifiedDate columns change.
        If FieldData IsNot Nothing Then
            AddUpdField(sqlset, FieldData, "FieldData", DBType.DBStringN, True)
        End If

        AddUpdField(sqlset, Main.GetCurrentLoginID(), "ModifiedBy", DBType.DBStringN)
        AddUpdField(sqlset, "GETDATE()", "ModifiedDate", DBType.DBDate)

        ' No row is inserted: the guard checks that the field exists in any job of the project,
        ' but the UPDATE also filters by Job, so a field held only by another job gives 0 rows.
        sql = "IF EXISTS (SELECT FieldData FROM tblPJTProjectData WHERE ProjectID = " & _
                    SQLQuotes(ProjectID, DBType.DBStringN) & _
                    " AND FieldName = " & SQLQuotes(FieldName, DBType.DBStringN) & ") " & _
                "UPDATE tblPJTProjectDATA SET " & sqlset & " WHERE ProjectID = " & _
                SQLQuotes(ProjectID, DBType.DBStringN) & _
                " AND FieldName = " & SQLQuotes(FieldName, DBType.DBStringN) & _
                " AND Job = " & SQLQuotes(Job, DBType.DBStringN)

        _UpdateProjectData = ExecSQLNonQuery(sql)

        Select Case _UpdateProjectData
            Case -1 : strErr &= "Project or Field may not exist."
            Case 0 : strErr &= "Error updating project data."
        End Select

    End Function

    Private Function _ReplaceProjectTypeFields(ByVal ProjectID As String, ByVal Job As String, ByVal ProjectType As String) As Boolean
        On Error GoTo ErrHandler
        Dim sql As String

        ' Removes the job's fields that the new type lacks, then adds the new type's missing
        ' fields with empty data. Example: old fields A and B, new fields B and C: A is deleted, B
        ' keeps its data, C is added empty.
        sql = "DELETE FROM tblPJTProjectData WHERE ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN) & _
                " AND Job = " & SQLQuotes(Job, DBType.DBStringN) & _
                " AND FieldName NOT IN (SELECT FieldName FROM tblPJTTypeFieldNames WHERE ProjectType = " & SQLQuotes(ProjectType, DBType.DBStringN) & ");" & _
             "INSERT INTO tblPJTProjectData (ProjectID, Job, FieldName, CreatedBy) SELECT " & SQLQuotes(ProjectID, DBType.DBStringN) & _
                ", " & SQLQuotes(Job, DBType.DBStringN) & ", FieldName, " & Main.GetCurrentLoginID & " FROM tblPJTTypeFieldNames WHERE ProjectType = " & SQLQuotes(ProjectType, DBType.DBStringN) & _
                " AND FieldName NOT IN (SELECT FieldName FROM tblPJTProjectData WHERE ProjectID = " & SQLQuotes(ProjectID, DBType.DBStringN) & " AND Job = " & SQLQuotes(Job, DBType.DBStringN) & ")"
        ExecSQLNonQuery(sql)

        ' Returns before the handler label, so the normal path does not fall into it.
        Return True

ErrHandler:
        Return (False)

    End Function

End Module
