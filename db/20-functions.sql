-- iProject database (PostgreSQL 15): the scalar and table-valued functions the app's T-SQL calls (dbo.fn..., dbo.tf...).
-- String parameters are text (a citext column, a literal or a text value all fit); the bodies compare through citext.
-- Functions the code compares with 1/0 return integer.

-- ---------------------------------------------------------------------------------------------------------------
-- Internal helpers
-- ---------------------------------------------------------------------------------------------------------------

-- 1 when a recipient target (e.g. 'c{admin};t{Staff}') names the login: c{UserName} or t{TagName} of one of its roles.
CREATE FUNCTION fnPJT_TargetHasLogin(Target text, LoginID integer) RETURNS integer
LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN $1 IS NOT NULL AND (
              EXISTS (SELECT 1 FROM tblSecLogins L
                      WHERE L.LoginID = $2 AND strpos(lower($1), lower('c{' || L.UserName || '}')) > 0)
           OR EXISTS (SELECT 1 FROM tblCtcPersons PE
                      INNER JOIN tblCtcRoles R ON R.PersonID = PE.PersonID
                      INNER JOIN tblCtcRoleTags RT ON RT.RoleID = R.RoleID
                      WHERE PE.LoginID = $2 AND strpos(lower($1), lower('t{' || RT.TagName || '}')) > 0))
           THEN 1 ELSE 0 END
$$;

-- 1 when the login is a project admin: one of its role tags is on a 'Sec:SnPAdmin' security row.
CREATE FUNCTION fnPJT_IsAdminLogin(LoginID integer) RETURNS integer
LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (
        SELECT 1 FROM tblPJTProjectSecurity PS
        INNER JOIN tblCtcRoleTags RT ON RT.TagName = PS.TagName
        INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
        INNER JOIN tblCtcPersons PE ON PE.PersonID = R.PersonID
        WHERE PS.ProjectID = 'Sec:SnPAdmin' AND PE.LoginID = $1) THEN 1 ELSE 0 END
$$;

-- 1 when the login may use a security template with that permission (as iProject._HaveTemplatePermission:
-- a template security row whose TagName is empty or one of the login's tags), or is a project admin.
CREATE FUNCTION fnPJT_HasTemplatePermission(TemplateID text, Permission integer, LoginID integer) RETURNS integer
LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (
        SELECT 1 FROM tblPJTProjectSecurity PS
        INNER JOIN tblCtcRoleTags RT ON (length(COALESCE(PS.TagName, '')) = 0 OR RT.TagName = PS.TagName)
        INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
        INNER JOIN tblCtcPersons PE ON PE.PersonID = R.PersonID
        WHERE PE.LoginID = $3 AND PS.ProjectID = $1::citext AND PS.Permission = $2)
      OR fnPJT_IsAdminLogin($3) = 1 THEN 1 ELSE 0 END
$$;

-- ---------------------------------------------------------------------------------------------------------------
-- dbo.fnPJT_CanAccessProjectID(N'pid', Permission 1-4, LoginID) -> 1/0
-- A security row of the project with that permission whose Target names the login (or whose TagName is one of
-- the login's tags); a role on the project gives View (4). The admin fallback stays in the VB code.
-- ---------------------------------------------------------------------------------------------------------------
CREATE FUNCTION fnPJT_CanAccessProjectID(ProjectID text, Permission integer, LoginID integer) RETURNS integer
LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (
            SELECT 1 FROM tblPJTProjectSecurity PS
            WHERE PS.ProjectID = $1::citext AND PS.Permission = $2
              AND (fnPJT_TargetHasLogin(PS.Target, $3) = 1
                   OR (length(COALESCE(PS.TagName, '')) > 0 AND EXISTS (
                        SELECT 1 FROM tblCtcRoleTags RT
                        INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
                        INNER JOIN tblCtcPersons PE ON PE.PersonID = R.PersonID
                        WHERE PE.LoginID = $3 AND RT.TagName = PS.TagName))))
        OR ($2 = 4 AND EXISTS (
            SELECT 1 FROM tblPJTProjectRoles PR
            INNER JOIN tblCtcRoles R ON R.RoleID = PR.RoleID
            INNER JOIN tblCtcPersons PE ON PE.PersonID = R.PersonID
            WHERE PR.ProjectID = $1::citext AND PE.LoginID = $3))
        THEN 1 ELSE 0 END
$$;

-- ---------------------------------------------------------------------------------------------------------------
-- dbo.fnPJT_GetNextProjectID('date', N'type', CRoleID) -> a new unused ProjectID, digits only: yymm + running
-- number of at least 3 digits (e.g. 2401001). Each call takes the next number, so it never repeats itself.
-- ---------------------------------------------------------------------------------------------------------------
CREATE FUNCTION fnPJT_GetNextProjectID(RecDate timestamp, ProjectType text, CRoleID integer) RETURNS text
LANGUAGE plpgsql VOLATILE AS $$
DECLARE
    v_prefix text := to_char(COALESCE(RecDate, localtimestamp), 'YYMM');
    v_no     integer;
    v_id     text;
BEGIN
    INSERT INTO tblPJTNextID (Prefix, LastNo) VALUES (v_prefix, 0) ON CONFLICT DO NOTHING;
    LOOP
        UPDATE tblPJTNextID N SET LastNo = N.LastNo + 1 WHERE N.Prefix = v_prefix RETURNING N.LastNo INTO v_no;
        v_id := v_prefix || CASE WHEN v_no < 1000 THEN lpad(v_no::text, 3, '0') ELSE v_no::text END;
        EXIT WHEN NOT EXISTS (SELECT 1 FROM tblPJTProjects P WHERE P.ProjectID = v_id::citext)
              AND NOT EXISTS (SELECT 1 FROM tblPJTProjectSecurity PS WHERE PS.ProjectID = v_id::citext);
    END LOOP;
    RETURN v_id;
END
$$;

-- ---------------------------------------------------------------------------------------------------------------
-- dbo.fnPJT_GetProjectFilePath(N'pid', N'param2') -> relative folder of the project's files, never NULL:
-- <PJTConfig/PJTDir>\<ProjectID>[\<Param2>]
-- ---------------------------------------------------------------------------------------------------------------
CREATE FUNCTION fnPJT_GetProjectFilePath(ProjectID text, Param2 text) RETURNS text
LANGUAGE sql STABLE AS $$
    SELECT COALESCE(NULLIF((SELECT L.Description::text FROM tblPJTLookup L
                            WHERE L.LookupCat = 'PJTConfig' AND L.LookupKey = 'PJTDir'), ''), '\Projects')
           || '\' || COALESCE($1, '')
           || CASE WHEN length(COALESCE($2, '')) > 0 THEN '\' || $2 ELSE '' END
$$;

-- ---------------------------------------------------------------------------------------------------------------
-- dbo.fnPJT_IsMyProject(ProjectID, RoleID, '') -> 1 when the role is on the project (any job); Param3 is unused.
-- dbo.fnPJT_IsMyProject_PersonID(ProjectID, PersonID, '') -> 1 when one of the person's roles is on the project.
-- ---------------------------------------------------------------------------------------------------------------
CREATE FUNCTION fnPJT_IsMyProject(ProjectID text, RoleID integer, Param3 text DEFAULT '') RETURNS integer
LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM tblPJTProjectRoles PR
                             WHERE PR.ProjectID = $1::citext AND PR.RoleID = $2) THEN 1 ELSE 0 END
$$;

CREATE FUNCTION fnPJT_IsMyProject_PersonID(ProjectID text, PersonID integer, Param3 text DEFAULT '') RETURNS integer
LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM tblPJTProjectRoles PR
                             INNER JOIN tblCtcRoles R ON R.RoleID = PR.RoleID
                             WHERE PR.ProjectID = $1::citext AND R.PersonID = $2) THEN 1 ELSE 0 END
$$;

-- ---------------------------------------------------------------------------------------------------------------
-- dbo.fnPJT_GetPJTStatusCountByType(ItemKey, SecLevel, RoleID, N'TypeA|TypeB') -> number of projects whose status
-- is the stage or one of the stages under it, limited to the '|'-listed project types ('' = all types).
-- SecLevel 1 All; 2 Team: projects holding a role that shares a role tag with RoleID (all when RoleID <= 0);
-- 3 My: projects on which RoleID holds a role.
-- dbo.fnPJT_GetPJTStatusCount(ItemKey, SecLevel, RoleID) -> the same for every type.
-- ---------------------------------------------------------------------------------------------------------------
CREATE FUNCTION fnPJT_GetPJTStatusCountByType(ItemKey text, SecLevel integer, RoleID integer, ProjectTypes text)
RETURNS integer
LANGUAGE sql STABLE AS $$
    WITH RECURSIVE Stg AS (
        SELECT S.ItemID, S.ItemKey FROM tblPJTProjectStages S WHERE S.ItemKey = $1::citext
        UNION
        SELECT S.ItemID, S.ItemKey FROM tblPJTProjectStages S INNER JOIN Stg ON S.ParentID = Stg.ItemID
    )
    SELECT COUNT(DISTINCT P.ProjectID)::integer
    FROM tblPJTProjects P
    LEFT OUTER JOIN tblPJTProjectJobs J ON J.ProjectID = P.ProjectID AND J.Job = ''
    WHERE P.Status IN (SELECT Stg.ItemKey FROM Stg)
      AND (length(COALESCE($4, '')) = 0
           OR J.Type IN (SELECT btrim(t)::citext FROM unnest(string_to_array($4, '|')) AS t WHERE length(btrim(t)) > 0))
      AND CASE COALESCE($2, 1)
            WHEN 3 THEN EXISTS (SELECT 1 FROM tblPJTProjectRoles PR
                                WHERE PR.ProjectID = P.ProjectID AND PR.RoleID = $3)
            WHEN 2 THEN COALESCE($3, 0) <= 0
                     OR EXISTS (SELECT 1 FROM tblPJTProjectRoles PR
                                WHERE PR.ProjectID = P.ProjectID
                                  AND (PR.RoleID = $3 OR PR.RoleID IN (
                                        SELECT T2.RoleID FROM tblCtcRoleTags T1
                                        INNER JOIN tblCtcRoleTags T2 ON T2.TagName = T1.TagName
                                        WHERE T1.RoleID = $3)))
            ELSE true
          END
$$;

CREATE FUNCTION fnPJT_GetPJTStatusCount(ItemKey text, SecLevel integer, RoleID integer) RETURNS integer
LANGUAGE sql STABLE AS $$
    SELECT fnPJT_GetPJTStatusCountByType($1, $2, $3, '')
$$;

-- ---------------------------------------------------------------------------------------------------------------
-- Business-record helpers used by PJTStatus.aspx
-- dbo.fnBP_GetRecTypeDescription(RecType, 0) -> label (tblBPLookup 'RecType'), else the RecType itself.
-- dbo.fnBP_CanAccessRecType(N'RecType', N'FinCenter', Permission, LoginID) -> the FinCenter when one of the login's
--   tags has that permission on the record type (tblBPRecTypeSecurity), '' otherwise.
-- dbo.fnBP_GetRoleTgtForTempID(TempID, LoginID, N'pid') -> the role a new record is addressed to: the project's
--   primary contact (CRoleID), 0 if none.
-- ---------------------------------------------------------------------------------------------------------------
CREATE FUNCTION fnBP_GetRecTypeDescription(RecType text, Flag integer DEFAULT 0) RETURNS text
LANGUAGE sql STABLE AS $$
    SELECT COALESCE((SELECT NULLIF(L.Description::text, '') FROM tblBPLookup L
                     WHERE L.LookupCat = 'RecType' AND L.LookupKey = $1::citext), $1)
$$;

CREATE FUNCTION fnBP_CanAccessRecType(RecType text, FinCenter text, Permission integer, LoginID integer) RETURNS text
LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (
        SELECT 1 FROM tblBPRecTypeSecurity BPS
        INNER JOIN tblCtcRoleTags RT ON RT.TagName = BPS.TagName
        INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
        INNER JOIN tblCtcPersons PE ON PE.PersonID = R.PersonID
        WHERE BPS.RecType = $1::citext AND BPS.Permission = $3 AND PE.LoginID = $4)
    THEN COALESCE($2, '') ELSE '' END
$$;

CREATE FUNCTION fnBP_GetRoleTgtForTempID(TempID integer, LoginID integer, ProjectID text) RETURNS integer
LANGUAGE sql STABLE AS $$
    SELECT COALESCE((SELECT P.CRoleID FROM tblPJTProjects P WHERE P.ProjectID = $3::citext), 0)
$$;

-- ---------------------------------------------------------------------------------------------------------------
-- SELECT * FROM dbo.tfPJT_GetCommsLog(N'pid') ORDER BY TargetDate DESC
-- The project's communication log (tblCtcContacts rows written by the iContact stand-in with this ProjectID).
-- ---------------------------------------------------------------------------------------------------------------
CREATE FUNCTION tfPJT_GetCommsLog(ProjectID text)
RETURNS TABLE (ContactID integer, TargetDate timestamp, Subject citext, Remarks citext, ComType citext,
               CommentType citext, Status citext, RoleID integer, CreatedBy integer, CreatedByName citext)
LANGUAGE sql STABLE AS $$
    SELECT C.ContactID, C.TargetDate, C.Subject, C.Remarks, C.ComType, C.CommentType, C.Status, C.RoleID,
           COALESCE(C.CreatedBy, C.UserID), COALESCE(L.DispName, L.UserName)
    FROM tblCtcContacts C
    LEFT OUTER JOIN tblSecLogins L ON L.LoginID = COALESCE(C.CreatedBy, C.UserID)
    WHERE C.ProjectID = $1::citext
$$;
