-- iProject database (PostgreSQL 15): the app's stored procedures, as PostgreSQL functions (convention of the SQL
-- Server stand-in): same name, parameters in the T-SQL positional order, every OUTPUT parameter INOUT (with DEFAULT
-- NULL so the caller may leave it out); a procedure with OUTPUT parameters returns its INOUT record, one without
-- returns integer = rows its DML affected, or NULL when no DML ran. No procedure sends a result set of its own.
-- T-SQL bit OUTPUT parameters are boolean here.

-- ---------------------------------------------------------------------------------------------------------------
-- EXEC dbo.spPJT_UpdateProjectStatus N'pid', LoginID, N'status', 'DateEffFrom', 1|0 (current), N'remarks',
--                                    @Success OUTPUT, @ReturnMsg OUTPUT
-- Adds a status-log row; when current, also sets the project's Status and StatusDate. ReturnMsg '' on success.
-- ---------------------------------------------------------------------------------------------------------------
CREATE FUNCTION spPJT_UpdateProjectStatus(ProjectID text, LoginID integer, Status text, DateEffFrom timestamp,
                                          IsCurrent integer, Remarks text,
                                          INOUT Success boolean DEFAULT NULL, INOUT ReturnMsg text DEFAULT NULL)
LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE
    v_pid    citext    := spPJT_UpdateProjectStatus.ProjectID;
    v_status citext    := spPJT_UpdateProjectStatus.Status;
    v_date   timestamp := COALESCE(spPJT_UpdateProjectStatus.DateEffFrom, localtimestamp(0));
BEGIN
    Success := false;
    IF NOT EXISTS (SELECT 1 FROM tblPJTProjects P WHERE P.ProjectID = v_pid) THEN
        ReturnMsg := 'Project ' || COALESCE(v_pid::text, '') || ' does not exist.';
        RETURN;
    END IF;
    IF NOT EXISTS (SELECT 1 FROM tblPJTLookup L WHERE L.LookupCat = 'Status' AND L.LookupKey = v_status) THEN
        ReturnMsg := 'Status ' || COALESCE(v_status::text, '') || ' does not exist.';
        RETURN;
    END IF;

    INSERT INTO tblPJTStatusLog (ProjectID, Status, DateEffFrom, CreatedBy, CreatedDate, Remarks)
    VALUES (v_pid, v_status, v_date, spPJT_UpdateProjectStatus.LoginID, localtimestamp,
            COALESCE(spPJT_UpdateProjectStatus.Remarks, ''));

    IF COALESCE(IsCurrent, 0) <> 0 THEN
        UPDATE tblPJTProjects P SET Status = v_status, StatusDate = v_date WHERE P.ProjectID = v_pid;
    END IF;

    Success := true;
    ReturnMsg := '';
END
$$;

-- ---------------------------------------------------------------------------------------------------------------
-- EXEC dbo.spPJT_AddProjectPersonRole N'pid', LoginID, N'job', RoleID, N'RoleTypeKey', @Success OUTPUT, @ReturnMsg OUTPUT
-- Puts the role on the project's job with that role type. ReturnMsg '' on success.
-- ---------------------------------------------------------------------------------------------------------------
CREATE FUNCTION spPJT_AddProjectPersonRole(ProjectID text, LoginID integer, Job text, RoleID integer, RoleTypeKey text,
                                           INOUT Success boolean DEFAULT NULL, INOUT ReturnMsg text DEFAULT NULL)
LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE
    v_pid  citext  := spPJT_AddProjectPersonRole.ProjectID;
    v_job  citext  := COALESCE(spPJT_AddProjectPersonRole.Job, '');
    v_role integer := spPJT_AddProjectPersonRole.RoleID;
    v_type citext  := COALESCE(spPJT_AddProjectPersonRole.RoleTypeKey, '');
BEGIN
    Success := false;
    IF NOT EXISTS (SELECT 1 FROM tblPJTProjects P WHERE P.ProjectID = v_pid) THEN
        ReturnMsg := 'Project ' || COALESCE(v_pid::text, '') || ' does not exist.';
        RETURN;
    END IF;
    IF COALESCE(v_role, 0) <= 0 THEN
        ReturnMsg := 'No person selected.';
        RETURN;
    END IF;
    IF NOT EXISTS (SELECT 1 FROM tblPJTLookup L WHERE L.LookupCat = 'RType' AND L.LookupKey = v_type) THEN
        ReturnMsg := 'Role type ' || v_type::text || ' does not exist.';
        RETURN;
    END IF;
    IF EXISTS (SELECT 1 FROM tblPJTProjectRoles PR
               WHERE PR.ProjectID = v_pid AND PR.Job = v_job AND PR.RoleID = v_role AND PR.RoleType = v_type) THEN
        ReturnMsg := 'This person already has that role in the project.';
        RETURN;
    END IF;

    INSERT INTO tblPJTProjectRoles (ProjectID, Job, RoleID, RoleType) VALUES (v_pid, v_job, v_role, v_type);

    Success := true;
    ReturnMsg := '';
END
$$;

-- ---------------------------------------------------------------------------------------------------------------
-- EXEC dbo.spPJT_DelProjectPersonRole N'pid', LoginID, N'job', RoleID, N'RoleTypeKey' ('' = any), @Success OUTPUT,
--                                     @ReturnMsg OUTPUT
-- Removes the role from the project's job.
-- ---------------------------------------------------------------------------------------------------------------
CREATE FUNCTION spPJT_DelProjectPersonRole(ProjectID text, LoginID integer, Job text, RoleID integer, RoleTypeKey text,
                                           INOUT Success boolean DEFAULT NULL, INOUT ReturnMsg text DEFAULT NULL)
LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE
    v_pid  citext  := spPJT_DelProjectPersonRole.ProjectID;
    v_job  citext  := COALESCE(spPJT_DelProjectPersonRole.Job, '');
    v_role integer := spPJT_DelProjectPersonRole.RoleID;
    v_type citext  := COALESCE(spPJT_DelProjectPersonRole.RoleTypeKey, '');
    v_n    integer;
BEGIN
    DELETE FROM tblPJTProjectRoles PR
    WHERE PR.ProjectID = v_pid AND PR.Job = v_job AND PR.RoleID = v_role
      AND (length(v_type) = 0 OR PR.RoleType = v_type);
    GET DIAGNOSTICS v_n = ROW_COUNT;

    IF v_n > 0 THEN
        Success := true;
        ReturnMsg := '';
    ELSE
        Success := false;
        ReturnMsg := 'The person has no such role in the project.';
    END IF;
END
$$;

-- ---------------------------------------------------------------------------------------------------------------
-- DECLARE @ProjectID NVARCHAR(50), @Msg NVARCHAR(MAX);
-- EXECUTE spPJT_CreateNewProject N''(ProjectID, '' = next ID), N'type', N'templateID', N'title', N'client', CRoleID,
--   N'status', 'StatusDate', EstValue, DragOnSales, 'EstSaleClosure', N'source', EstSaleConfidence, N''(module),
--   LoginID, 1|0 (CheckPermission), @OProjectID=@ProjectID OUTPUT, @OMsg=@Msg OUTPUT
-- Creates the project: type check, template permission (Edit) when CheckPermission = 1, the ID, the project row,
-- the first status-log row and current status, job '' with the type, data rows from the type's fields, the
-- 'Client' role for CRoleID, and the security rows copied from the template (c{...} becomes c{<creator>}).
-- OProjectID = the new ID ('' on failure), OMsg = '' or the messages (HTML list items). All or nothing.
-- ---------------------------------------------------------------------------------------------------------------
CREATE FUNCTION spPJT_CreateNewProject(ProjectID text, ProjectType text, TemplateID text, Title text, Client text,
                                       CRoleID integer, Status text, StatusDate timestamp, EstValue numeric,
                                       DragOnSales numeric, EstSaleClosure timestamp, Source text,
                                       EstSaleConfidence numeric, ModName text, LoginID integer, CheckPermission integer,
                                       INOUT OProjectID text DEFAULT NULL, INOUT OMsg text DEFAULT NULL)
LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE
    v_pid      citext    := NULLIF(btrim(COALESCE(spPJT_CreateNewProject.ProjectID, '')), '');
    v_type     citext    := spPJT_CreateNewProject.ProjectType;
    v_tmpl     citext    := COALESCE(spPJT_CreateNewProject.TemplateID, '');
    v_status   citext    := NULLIF(spPJT_CreateNewProject.Status, '');
    v_stsdate  timestamp := COALESCE(spPJT_CreateNewProject.StatusDate, localtimestamp(0));
    v_login    integer   := spPJT_CreateNewProject.LoginID;
    v_croleid  integer   := CASE WHEN spPJT_CreateNewProject.CRoleID > 0 THEN spPJT_CreateNewProject.CRoleID END;
    v_user     citext;
    v_tries    integer   := 0;
    v_ok       boolean;
    v_msg      text;
    v_n        integer;
BEGIN
    OProjectID := '';
    OMsg := '';

    IF v_type IS NULL OR NOT EXISTS (SELECT 1 FROM tblPJTLookup L WHERE L.LookupCat = 'ProjectType' AND L.LookupKey = v_type) THEN
        OMsg := '<li>Project type ' || COALESCE(v_type::text, '') || ' does not exist.</li>';
        RETURN;
    END IF;

    IF COALESCE(CheckPermission, 0) = 1 AND fnPJT_HasTemplatePermission(v_tmpl, 2, v_login) = 0 THEN
        OMsg := '<li>You do not have sufficient permission to use that security template.</li>';
        RETURN;
    END IF;

    IF v_status IS NULL THEN
        SELECT L.LookupKey INTO v_status FROM tblPJTLookup L WHERE L.LookupCat = 'Status'
        ORDER BY L.DispOrder, L.LookupKey LIMIT 1;
    END IF;

    IF v_pid IS NULL THEN
        LOOP
            v_pid := fnPJT_GetNextProjectID(localtimestamp, v_type, v_croleid);
            EXIT WHEN NOT EXISTS (SELECT 1 FROM tblPJTProjects P WHERE P.ProjectID = v_pid);
            v_tries := v_tries + 1;
            IF v_tries >= 6 THEN
                OMsg := '<li>Error generating new project id! Please contact software support</li>';
                RETURN;
            END IF;
        END LOOP;
    ELSIF EXISTS (SELECT 1 FROM tblPJTProjects P WHERE P.ProjectID = v_pid) THEN
        OMsg := '<li>ID already in use, please use another ID.</li>';
        RETURN;
    END IF;

    BEGIN
        INSERT INTO tblPJTProjects (ProjectID, Title, Client, CRoleID, Status, StatusDate, EstValue, DragOnSales,
                                    EstSaleClosure, Source, EstSaleConfidence, CreatedBy, CreatedDate)
        VALUES (v_pid, spPJT_CreateNewProject.Title, NULLIF(spPJT_CreateNewProject.Client, ''), v_croleid,
                v_status, v_stsdate, spPJT_CreateNewProject.EstValue, spPJT_CreateNewProject.DragOnSales,
                spPJT_CreateNewProject.EstSaleClosure, spPJT_CreateNewProject.Source,
                spPJT_CreateNewProject.EstSaleConfidence, v_login, localtimestamp);

        SELECT r.Success, r.ReturnMsg INTO v_ok, v_msg
        FROM spPJT_UpdateProjectStatus(v_pid, v_login, v_status, v_stsdate, 1, '') r;
        IF NOT v_ok THEN
            OMsg := OMsg || '<li>' || COALESCE(v_msg, '') || '</li>';
        END IF;

        INSERT INTO tblPJTProjectJobs (ProjectID, Job, Type) VALUES (v_pid, '', v_type);

        INSERT INTO tblPJTProjectData (ProjectID, Job, FieldName, CreatedBy, CreatedDate)
        SELECT v_pid, '', TFN.FieldName, v_login, localtimestamp
        FROM tblPJTTypeFieldNames TFN WHERE TFN.ProjectType = v_type;

        IF v_croleid IS NOT NULL THEN
            SELECT r.Success, r.ReturnMsg INTO v_ok, v_msg
            FROM spPJT_AddProjectPersonRole(v_pid, v_login, '', v_croleid, 'Client') r;
            IF NOT v_ok THEN
                OMsg := OMsg || '<li>' || COALESCE(v_msg, '') || '</li>';
            END IF;
        END IF;

        SELECT L.UserName INTO v_user FROM tblSecLogins L WHERE L.LoginID = v_login;

        INSERT INTO tblPJTProjectSecurity (ProjectID, ModName, Permission, Target)
        SELECT v_pid, TS.ModName, TS.Permission,
               CASE WHEN v_user IS NOT NULL AND strpos(TS.Target::text, 'c{') > 0
                    THEN replace(TS.Target::text,
                                 substr(TS.Target::text, strpos(TS.Target::text, 'c{'),
                                        strpos(substr(TS.Target::text, strpos(TS.Target::text, 'c{')), '}')),
                                 'c{' || v_user::text || '}')
                    ELSE TS.Target::text END
        FROM tblPJTTemplateSecurity TS
        INNER JOIN tblPJTLookup L ON L.LookupCat = 'ModName' AND TS.ModName = L.LookupKey
        WHERE TS.TemplateID = v_tmpl;
        GET DIAGNOSTICS v_n = ROW_COUNT;
        IF v_n = 0 THEN
            OMsg := OMsg || '<li>Security template ' || v_tmpl::text || ' has no settings to copy.</li>';
        END IF;

        OProjectID := v_pid;
    EXCEPTION WHEN OTHERS THEN
        OProjectID := '';
        OMsg := '<li>Error creating project record: ' || SQLERRM || '</li>';
    END;
END
$$;

-- ---------------------------------------------------------------------------------------------------------------
-- EXECUTE spPJT_DeleteProject N'pid'  -> rows deleted (project and its jobs, data, roles, security, status log,
-- shortlist rows)
-- ---------------------------------------------------------------------------------------------------------------
CREATE FUNCTION spPJT_DeleteProject(ProjectID text) RETURNS integer
LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE
    v_pid   citext  := spPJT_DeleteProject.ProjectID;
    v_n     integer;
    v_total integer := 0;
BEGIN
    DELETE FROM tblPJTProjectData T WHERE T.ProjectID = v_pid;      GET DIAGNOSTICS v_n = ROW_COUNT; v_total := v_total + v_n;
    DELETE FROM tblPJTProjectRoles T WHERE T.ProjectID = v_pid;     GET DIAGNOSTICS v_n = ROW_COUNT; v_total := v_total + v_n;
    DELETE FROM tblPJTProjectJobs T WHERE T.ProjectID = v_pid;      GET DIAGNOSTICS v_n = ROW_COUNT; v_total := v_total + v_n;
    DELETE FROM tblPJTProjectSecurity T WHERE T.ProjectID = v_pid;  GET DIAGNOSTICS v_n = ROW_COUNT; v_total := v_total + v_n;
    DELETE FROM tblPJTStatusLog T WHERE T.ProjectID = v_pid;        GET DIAGNOSTICS v_n = ROW_COUNT; v_total := v_total + v_n;
    DELETE FROM tblPJTShortlist T WHERE T.ProjectID = v_pid;        GET DIAGNOSTICS v_n = ROW_COUNT; v_total := v_total + v_n;
    DELETE FROM tblPJTProjects T WHERE T.ProjectID = v_pid;         GET DIAGNOSTICS v_n = ROW_COUNT; v_total := v_total + v_n;
    RETURN v_total;
END
$$;

-- ---------------------------------------------------------------------------------------------------------------
-- Mail notifications (into tblMailOutbox), switched by tblPJTLookup 'EmailNotification' rows.
-- ---------------------------------------------------------------------------------------------------------------
-- true for '1', '-1', 'True', 'Yes', 'On' (as VB's CBool would read the lookup Description)
CREATE FUNCTION fnPJT_LookupFlag(LookupCat text, LookupKey text) RETURNS boolean
LANGUAGE sql STABLE AS $$
    SELECT COALESCE((SELECT CASE WHEN lower(btrim(L.Description::text)) IN ('true', 'yes', 'on') THEN true
                                 WHEN btrim(L.Description::text) ~ '^[+-]?[0-9]+$' THEN btrim(L.Description::text)::numeric <> 0
                                 ELSE false END
                     FROM tblPJTLookup L WHERE L.LookupCat = $1::citext AND L.LookupKey = $2::citext), false)
$$;

-- EXEC dbo.spPJT_SendEmailOnRoleAssigned N'pid', N'<RoleID>'
-- When SendOnRoleAssigned is on and the role holds the ToRoleType role (any type when ToRoleType is empty) on the
-- project, mails the role's address. Returns the mails queued, NULL when notifications are off.
CREATE FUNCTION spPJT_SendEmailOnRoleAssigned(ProjectID text, RoleID integer) RETURNS integer
LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE
    v_pid    citext  := spPJT_SendEmailOnRoleAssigned.ProjectID;
    v_role   integer := spPJT_SendEmailOnRoleAssigned.RoleID;
    v_totype citext;
    v_n      integer;
BEGIN
    IF NOT fnPJT_LookupFlag('EmailNotification', 'SendOnRoleAssigned') THEN
        RETURN NULL;
    END IF;
    SELECT NULLIF(L.Description, '') INTO v_totype FROM tblPJTLookup L
    WHERE L.LookupCat = 'EmailNotification' AND L.LookupKey = 'ToRoleType';

    INSERT INTO tblMailOutbox (ToAddr, Subject, Body)
    SELECT DISTINCT COALESCE(NULLIF(R.Email1, ''), R.Email2),
           'Project ' || P.ProjectID || ': you have been assigned as ' || COALESCE(RT.Description, PR.RoleType),
           'Dear ' || COALESCE(PE.DisplayName, '') || ',' || chr(10) || chr(10) ||
           'You have been assigned as ' || COALESCE(RT.Description, PR.RoleType) || ' to project ' ||
           P.ProjectID || ' ' || COALESCE(P.Title, '') || '.'
    FROM tblPJTProjectRoles PR
    INNER JOIN tblPJTProjects P ON P.ProjectID = PR.ProjectID
    INNER JOIN tblCtcRoles R ON R.RoleID = PR.RoleID
    LEFT OUTER JOIN tblCtcPersons PE ON PE.PersonID = R.PersonID
    LEFT OUTER JOIN tblPJTLookup RT ON RT.LookupCat = 'RType' AND RT.LookupKey = PR.RoleType
    WHERE PR.ProjectID = v_pid AND PR.RoleID = v_role
      AND (v_totype IS NULL OR PR.RoleType = v_totype)
      AND length(COALESCE(NULLIF(R.Email1, ''), R.Email2, '')) > 0;
    GET DIAGNOSTICS v_n = ROW_COUNT;
    RETURN v_n;
END
$$;

-- EXEC [dbo].[spPJT_SendEmailOnStatusChanged] N'pid', N'status'
-- When SendOnStatusChanged is on, mails every role of the project holding the ToRoleType role (every role when
-- ToRoleType is empty). Returns the mails queued, NULL when notifications are off.
CREATE FUNCTION spPJT_SendEmailOnStatusChanged(ProjectID text, Status text) RETURNS integer
LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE
    v_pid    citext := spPJT_SendEmailOnStatusChanged.ProjectID;
    v_status citext := spPJT_SendEmailOnStatusChanged.Status;
    v_totype citext;
    v_n      integer;
BEGIN
    IF NOT fnPJT_LookupFlag('EmailNotification', 'SendOnStatusChanged') THEN
        RETURN NULL;
    END IF;
    SELECT NULLIF(L.Description, '') INTO v_totype FROM tblPJTLookup L
    WHERE L.LookupCat = 'EmailNotification' AND L.LookupKey = 'ToRoleType';

    INSERT INTO tblMailOutbox (ToAddr, Subject, Body)
    SELECT M.ToAddr,
           'Project ' || M.ProjectID || ' is now ' || M.StatusDesc,
           'Project ' || M.ProjectID || ' ' || M.Title || ' has changed to status ' || M.StatusDesc || '.'
    FROM (SELECT DISTINCT COALESCE(NULLIF(R.Email1, ''), R.Email2) AS ToAddr, P.ProjectID,
                 COALESCE(P.Title, '') AS Title, COALESCE(LS.Description, v_status, '') AS StatusDesc
          FROM tblPJTProjectRoles PR
          INNER JOIN tblPJTProjects P ON P.ProjectID = PR.ProjectID
          INNER JOIN tblCtcRoles R ON R.RoleID = PR.RoleID
          LEFT OUTER JOIN tblPJTLookup LS ON LS.LookupCat = 'Status' AND LS.LookupKey = v_status
          WHERE PR.ProjectID = v_pid
            AND (v_totype IS NULL OR PR.RoleType = v_totype)
            AND length(COALESCE(NULLIF(R.Email1, ''), R.Email2, '')) > 0) M;
    GET DIAGNOSTICS v_n = ROW_COUNT;
    RETURN v_n;
END
$$;

-- ---------------------------------------------------------------------------------------------------------------
-- Sample data-driven procedures
-- ---------------------------------------------------------------------------------------------------------------
-- Grid cell update (column configuration OtherData1 = 'spPJT_UpdateTitle', SalesListing(Admin)2):
-- EXECUTE dbo.spPJT_UpdateTitle N'key', N'value', '', 'now', LoginID -> rows updated (0 unless the login has Edit
-- on the project, as fnPJT_CanAccessProjectID decides, or is a project admin)
CREATE FUNCTION spPJT_UpdateTitle(KeyID text, NewValue text, Param3 text, ModDate timestamp, LoginID integer)
RETURNS integer
LANGUAGE plpgsql AS $$
DECLARE
    v_n integer;
BEGIN
    UPDATE tblPJTProjects P SET Title = $2 WHERE P.ProjectID = $1::citext
      AND (fnPJT_CanAccessProjectID($1, 2, $5) = 1 OR fnPJT_IsAdminLogin($5) = 1);
    GET DIAGNOSTICS v_n = ROW_COUNT;
    RETURN v_n;
END
$$;

-- BPConv button (tblMainTabs 'BPConv.<RecType>' row, CustomData2 = 'spBP_GetConvButton', CustomData1 = target
-- record type), PJTStatus.aspx:
-- EXEC spBP_GetConvButton LoginID, N'RecID', N'RecType', N'BPConv.<RecType>', TabKey, N'CustomData1',
--      @Visible OUTPUT, @Enabled OUTPUT, @Text OUTPUT, @ToolTip OUTPUT, @CommandArgument OUTPUT
-- Visible for a record that is not cancelled; enabled when the login may add the target record type.
CREATE FUNCTION spBP_GetConvButton(LoginID integer, RecID text, RecType text, ModuleName text, TabKey integer,
                                   CustomData1 text,
                                   INOUT Visible boolean DEFAULT NULL, INOUT Enabled boolean DEFAULT NULL,
                                   INOUT Text text DEFAULT NULL, INOUT ToolTip text DEFAULT NULL,
                                   INOUT CommandArgument text DEFAULT NULL)
LANGUAGE plpgsql AS $$
DECLARE
    v_fin    citext;
    v_status citext;
    v_desc   text := fnBP_GetRecTypeDescription($6, 0);
BEGIN
    SELECT M.FinCenter, M.Status INTO v_fin, v_status FROM tblBPRecMain M WHERE M.RecID = $2::citext;
    Visible := FOUND AND length(COALESCE($6, '')) > 0 AND COALESCE(v_status, '') <> 'Cancelled';
    Enabled := Visible AND length(fnBP_CanAccessRecType($6, COALESCE(v_fin::text, ''), 2, $1)) > 0;
    Text := 'Convert to ' || COALESCE(v_desc, '');
    ToolTip := 'Create a ' || COALESCE(v_desc, '') || ' from ' || COALESCE($2, '');
    CommandArgument := COALESCE($6, '');
END
$$;

-- Grid cell update of the Type column (OtherData1 = 'spPJT_UpdateType', SalesListing(Admin)2): sets the project
-- job's type when the value is a ProjectType key and the login may edit the project (as spPJT_UpdateTitle), else
-- changes nothing.
-- EXECUTE dbo.spPJT_UpdateType N'key', N'value', '', 'now', LoginID -> rows updated
CREATE FUNCTION spPJT_UpdateType(KeyID text, NewValue text, Param3 text, ModDate timestamp, LoginID integer)
RETURNS integer
LANGUAGE plpgsql AS $$
DECLARE
    v_n integer;
BEGIN
    UPDATE tblPJTProjectJobs J SET Type = L.LookupKey
    FROM tblPJTLookup L
    WHERE J.ProjectID = $1::citext AND J.Job = '' AND L.LookupCat = 'ProjectType' AND L.LookupKey = $2::citext
      AND (fnPJT_CanAccessProjectID($1, 2, $5) = 1 OR fnPJT_IsAdminLogin($5) = 1);
    GET DIAGNOSTICS v_n = ROW_COUNT;
    RETURN v_n;
END
$$;
