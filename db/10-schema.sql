-- iProject database (PostgreSQL 15) for the SQL Server stand-in: tables, views and the text/int operators.
-- Names are unquoted (any case works); text columns are citext (case-insensitive like SQL Server's CI collation);
-- money is numeric(19,4); dates are timestamp without time zone.

CREATE EXTENSION IF NOT EXISTS citext;

-- ---------------------------------------------------------------------------------------------------------------
-- Implicit text <-> int comparisons (SQL Server converts the nvarchar side to int):
--   tblPJTLookup.LookupKey = tblPJTProjectSecurity.Permission, LookupKey = 2, P.EstSaleConfidence = L.LookupKey,
--   ProjectID = 2401001, ProjectID IN (2401001, 2401002).
-- A text that is not a whole number never equals a number (SQL Server would raise a conversion error).
-- Only exact (citext|text, integer) pairs are added: unknown literals still resolve to the column's own type.
-- ---------------------------------------------------------------------------------------------------------------
CREATE FUNCTION pjt_txt_eq_int(text, integer) RETURNS boolean
    LANGUAGE sql IMMUTABLE STRICT PARALLEL SAFE
    AS $$ SELECT CASE WHEN btrim($1) ~ '^[+-]?[0-9]{1,18}$' THEN btrim($1)::numeric = $2 ELSE false END $$;
CREATE FUNCTION pjt_txt_ne_int(text, integer) RETURNS boolean
    LANGUAGE sql IMMUTABLE STRICT PARALLEL SAFE
    AS $$ SELECT NOT pjt_txt_eq_int($1, $2) $$;
CREATE FUNCTION pjt_int_eq_txt(integer, text) RETURNS boolean
    LANGUAGE sql IMMUTABLE STRICT PARALLEL SAFE
    AS $$ SELECT pjt_txt_eq_int($2, $1) $$;
CREATE FUNCTION pjt_int_ne_txt(integer, text) RETURNS boolean
    LANGUAGE sql IMMUTABLE STRICT PARALLEL SAFE
    AS $$ SELECT NOT pjt_txt_eq_int($2, $1) $$;
CREATE FUNCTION pjt_citext_eq_int(citext, integer) RETURNS boolean
    LANGUAGE sql IMMUTABLE STRICT PARALLEL SAFE
    AS $$ SELECT pjt_txt_eq_int($1::text, $2) $$;
CREATE FUNCTION pjt_citext_ne_int(citext, integer) RETURNS boolean
    LANGUAGE sql IMMUTABLE STRICT PARALLEL SAFE
    AS $$ SELECT NOT pjt_txt_eq_int($1::text, $2) $$;
CREATE FUNCTION pjt_int_eq_citext(integer, citext) RETURNS boolean
    LANGUAGE sql IMMUTABLE STRICT PARALLEL SAFE
    AS $$ SELECT pjt_txt_eq_int($2::text, $1) $$;
CREATE FUNCTION pjt_int_ne_citext(integer, citext) RETURNS boolean
    LANGUAGE sql IMMUTABLE STRICT PARALLEL SAFE
    AS $$ SELECT NOT pjt_txt_eq_int($2::text, $1) $$;

CREATE OPERATOR = (LEFTARG = citext, RIGHTARG = integer, FUNCTION = pjt_citext_eq_int,
                   COMMUTATOR = =, NEGATOR = <>, RESTRICT = eqsel, JOIN = eqjoinsel);
CREATE OPERATOR <> (LEFTARG = citext, RIGHTARG = integer, FUNCTION = pjt_citext_ne_int,
                    COMMUTATOR = <>, NEGATOR = =, RESTRICT = neqsel, JOIN = neqjoinsel);
CREATE OPERATOR = (LEFTARG = integer, RIGHTARG = citext, FUNCTION = pjt_int_eq_citext,
                   COMMUTATOR = =, NEGATOR = <>, RESTRICT = eqsel, JOIN = eqjoinsel);
CREATE OPERATOR <> (LEFTARG = integer, RIGHTARG = citext, FUNCTION = pjt_int_ne_citext,
                    COMMUTATOR = <>, NEGATOR = =, RESTRICT = neqsel, JOIN = neqjoinsel);
CREATE OPERATOR = (LEFTARG = text, RIGHTARG = integer, FUNCTION = pjt_txt_eq_int,
                   COMMUTATOR = =, NEGATOR = <>, RESTRICT = eqsel, JOIN = eqjoinsel);
CREATE OPERATOR <> (LEFTARG = text, RIGHTARG = integer, FUNCTION = pjt_txt_ne_int,
                    COMMUTATOR = <>, NEGATOR = =, RESTRICT = neqsel, JOIN = neqjoinsel);
CREATE OPERATOR = (LEFTARG = integer, RIGHTARG = text, FUNCTION = pjt_int_eq_txt,
                   COMMUTATOR = =, NEGATOR = <>, RESTRICT = eqsel, JOIN = eqjoinsel);
CREATE OPERATOR <> (LEFTARG = integer, RIGHTARG = text, FUNCTION = pjt_int_ne_txt,
                    COMMUTATOR = <>, NEGATOR = =, RESTRICT = neqsel, JOIN = neqjoinsel);

-- ---------------------------------------------------------------------------------------------------------------
-- iProject tables
-- ---------------------------------------------------------------------------------------------------------------
CREATE TABLE tblPJTProjects (
    ProjectID         citext PRIMARY KEY,            -- nvarchar(50); digits only when generated
    Title             citext,
    Client            citext,
    CRoleID           integer,                       -- primary contact (tblCtcRoles.RoleID)
    Status            citext,                        -- tblPJTLookup(Status).LookupKey = tblPJTProjectStages.ItemKey
    StatusDate        timestamp,
    EstValue          numeric(19,4),
    DragOnSales       numeric(19,4),
    EstSaleClosure    timestamp,
    Source            citext,
    EstSaleConfidence integer,                       -- tblPJTLookup(Confidence).LookupKey
    CreatedBy         integer,
    CreatedDate       timestamp NOT NULL DEFAULT now(),
    InfoID            integer                        -- KB nugget holding the project's files
);

CREATE TABLE tblPJTProjectJobs (
    ProjectID     citext NOT NULL,
    Job           citext NOT NULL DEFAULT '',        -- '' = the project-level job
    Type          citext,                            -- tblPJTLookup(ProjectType).LookupKey
    Remarks       citext,
    CurrentAction citext,
    PRIMARY KEY (ProjectID, Job)
);

CREATE TABLE tblPJTProjectData (
    ProjectID    citext NOT NULL,
    Job          citext NOT NULL DEFAULT '',
    FieldName    citext NOT NULL,                    -- nvarchar(50), "Category\Field"
    FieldData    citext,
    CreatedBy    integer,
    CreatedDate  timestamp DEFAULT now(),
    ModifiedBy   integer,
    ModifiedDate timestamp,
    PRIMARY KEY (ProjectID, Job, FieldName)
);

CREATE TABLE tblPJTFieldNames (
    FieldName       citext PRIMARY KEY,
    FieldType       integer,                         -- 1 date, 2 number, 3 currency, other text
    DefaultValueURL citext,
    DispOrder       integer
);

CREATE TABLE tblPJTTypeFieldNames (
    ProjectType citext NOT NULL,
    FieldName   citext NOT NULL,
    PRIMARY KEY (ProjectType, FieldName)
);

CREATE TABLE tblPJTFieldNamesSecurity (
    FieldName  citext NOT NULL,
    TagName    citext,                               -- NULL or '' = every tag
    Permission integer NOT NULL                      -- 2 edit, 4 view
);

CREATE TABLE tblPJTProjectRoles (
    ProjectID   citext NOT NULL,
    Job         citext NOT NULL DEFAULT '',
    RoleID      integer NOT NULL,
    RoleType    citext NOT NULL,                     -- tblPJTLookup(RType).LookupKey
    Description citext,
    PRIMARY KEY (ProjectID, Job, RoleID, RoleType)
);

CREATE TABLE tblPJTProjectSecurity (
    ProjectID  citext NOT NULL,                      -- project id, 'Sec:SnPAdmin', or a template id
    ModName    citext,
    Permission integer,                              -- 1 Security, 2 Edit, 3 Add, 4 View
    Target     citext,                               -- recipient tokens, e.g. c{admin};t{PJTAdmin}
    TagName    citext
);
CREATE INDEX ixPJTProjectSecurity_ProjectID ON tblPJTProjectSecurity (ProjectID);

CREATE TABLE tblPJTTemplateSecurity (
    TemplateID citext NOT NULL,                      -- nvarchar(20)
    ModName    citext NOT NULL,
    Permission integer NOT NULL,
    Target     citext,
    PRIMARY KEY (TemplateID, ModName, Permission)
);

CREATE TABLE tblPJTShortlist (
    LoginID   integer,
    ProjectID citext,
    SearchID  integer                                -- 1..n search generations, -1 list
);

CREATE TABLE tblPJTStatusLog (
    LogID       integer GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY,
    ProjectID   citext NOT NULL,
    Status      citext,
    DateEffFrom timestamp,
    CreatedBy   integer,
    CreatedDate timestamp DEFAULT now(),
    Remarks     citext
);
CREATE INDEX ixPJTStatusLog_ProjectID ON tblPJTStatusLog (ProjectID);

CREATE TABLE tblPJTProjectStages (
    ItemID               integer GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY,
    ParentID             integer,                    -- NULL or 0 = top level
    ItemKey              citext NOT NULL UNIQUE,
    Description          citext,
    DispOrder            integer,
    RelatedBPRecordTypes citext,                     -- 'Q|I'
    StageNotificationURL citext
);

CREATE TABLE tblPJTLookup (
    LookupCat   citext NOT NULL,
    LookupKey   citext NOT NULL,
    Description citext,
    DispOrder   integer,
    PRIMARY KEY (LookupCat, LookupKey)
);

-- running numbers behind fnPJT_GetNextProjectID (one row per yymm prefix)
CREATE TABLE tblPJTNextID (
    Prefix citext PRIMARY KEY,
    LastNo integer NOT NULL DEFAULT 0
);

-- events and tasks shown in the listings ("next event", overdue / open task counts); one row per role
CREATE TABLE tblPJTEvents (
    ContactID      integer NOT NULL,
    RoleID         integer NOT NULL,
    Event          citext,
    EventStartDate timestamp,
    ProjectID      citext NOT NULL,
    Job            citext NOT NULL DEFAULT '',
    PRIMARY KEY (ContactID, RoleID)
);

CREATE TABLE tblPJTTasks (
    TaskID      integer GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY,
    RoleID      integer NOT NULL,
    ProjectID   citext NOT NULL,
    Job         citext NOT NULL DEFAULT '',
    OStatus     citext,                              -- 'X' and 'C' = closed
    TaskDueDate timestamp
);

-- mail that the notification procedures would send (no mail server)
-- The project's log (modLogging.Log)
CREATE TABLE tblMainLog (
    LogID       serial PRIMARY KEY,
    ModuleName  citext,
    Data        citext,
    Severity    int,
    CreatedDate timestamp NOT NULL DEFAULT now()
);

CREATE TABLE tblMailOutbox (
    MailID      serial PRIMARY KEY,
    ToAddr      citext,
    Subject     citext,
    Body        citext,
    CreatedDate timestamp NOT NULL DEFAULT now()
);

-- ---------------------------------------------------------------------------------------------------------------
-- Tables of the rest of the product family that iProject reads (and a few it writes)
-- ---------------------------------------------------------------------------------------------------------------
CREATE TABLE tblSecLogins (
    LoginID  integer PRIMARY KEY,
    UserName citext,
    DispName citext
);

CREATE TABLE tblCtcPersons (
    PersonID    integer PRIMARY KEY,
    LoginID     integer,
    EntityType  citext,                              -- 'I' individual
    DisplayName citext
);

CREATE TABLE tblCtcRoles (
    RoleID       integer PRIMARY KEY,
    PersonID     integer,
    Organisation citext,                             -- '' or NULL for the individual role
    Tel1         citext,
    Tel2         citext,
    Mobile       citext,
    Email1       citext,
    Email2       citext,
    ModifiedDate timestamp,
    ModifiedBy   integer
);

CREATE TABLE tblCtcRoleTags (
    RoleID  integer NOT NULL,
    TagName citext NOT NULL,                         -- nvarchar(50)
    PRIMARY KEY (RoleID, TagName)
);

CREATE TABLE tblCtcSerialNo (
    sno integer PRIMARY KEY
);

-- communication log, written by the iContact stand-in (CreateContact2 / CreateContactInfo2)
CREATE TABLE tblCtcContacts (
    ContactID   serial PRIMARY KEY,
    UserID      integer,
    Subject     citext,
    Remarks     citext,
    ComType     citext,
    RoleID      integer,
    TargetDate  timestamp DEFAULT now(),
    CreatedBy   integer,
    ProjectID   citext,
    RefType     citext,
    CommentType citext,
    Status      citext
);

CREATE TABLE tblCtcContactInfo (
    ContactID integer,
    RoleID    integer,
    RefType   citext
);

CREATE TABLE tblMainTabs (
    Module      citext NOT NULL,                     -- 'PJ.x', 'BPView.<RecType>', 'BPPrint.<RecType>', 'BPConv.<RecType>'
    TabKey      integer NOT NULL,
    TabName     citext,
    Url         citext,
    Disabled    integer NOT NULL DEFAULT 0,          -- bit
    Css         citext,
    Js          citext,
    DispOrder   integer,
    CustomData1 citext,
    CustomData2 citext,                              -- BPConv: name of the button procedure
    PRIMARY KEY (Module, TabKey)
);

CREATE TABLE tblMainTabAC (
    Module  citext NOT NULL,
    TagName citext NOT NULL DEFAULT '',              -- '' = everyone
    PRIMARY KEY (Module, TagName)
);

-- business records (quotes, invoices ...) linked to projects
CREATE TABLE tblBPRecMain (
    RecID            citext PRIMARY KEY,
    RecType          citext,                         -- 'Q', 'I', ...
    FinCenter        citext,
    RecDate          timestamp,
    Recipient        citext,
    RecTitle         citext,
    IssuedBy         citext,
    ProjectID        citext,
    Status           citext,                         -- 'Confirmed', 'Cancelled', ...
    StatusDate       timestamp,
    AmountPaid       numeric(19,4) NOT NULL DEFAULT 0,
    LastModifiedDate timestamp DEFAULT now()
);

CREATE TABLE tblBPRecItems (
    ItemID      integer GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY,
    RecID       citext NOT NULL,
    ProjectID   citext,
    Description citext,
    Amount      numeric(19,4) NOT NULL DEFAULT 0
);

CREATE TABLE tblBPRecMainTemplates (
    RecID   citext PRIMARY KEY,
    RecType citext
);

CREATE TABLE tblBPRecTypeSecurity (
    RecType    citext NOT NULL,
    TagName    citext NOT NULL,
    Permission integer NOT NULL
);

CREATE TABLE tblBPLookup (
    LookupCat   citext NOT NULL,                     -- '<RecType>Status', 'RecType'
    LookupKey   citext NOT NULL,
    Description citext,
    DispOrder   integer,
    PRIMARY KEY (LookupCat, LookupKey)
);

CREATE TABLE tblBPQuotes (
    RecID       citext PRIMARY KEY,
    ProjectName citext,                              -- holds the ProjectID
    Status      citext
);

CREATE TABLE tblBPInvoices (
    RecID       citext PRIMARY KEY,
    PayByDate   timestamp,
    ProjectName citext,                              -- holds the ProjectID
    AmountPaid  numeric(19,4) NOT NULL DEFAULT 0
);

-- ---------------------------------------------------------------------------------------------------------------
-- Views
-- ---------------------------------------------------------------------------------------------------------------
CREATE VIEW vwPJTProjects AS
SELECT P.ProjectID, P.Title, P.Client, P.CRoleID, J.Type, J.Remarks, P.Status, LS.Description AS StatusDesc,
       LS.DispOrder AS Phase, P.StatusDate, P.EstValue, P.DragOnSales, P.EstSaleClosure, P.Source,
       P.EstSaleConfidence, P.CreatedBy, P.CreatedDate, P.InfoID
FROM tblPJTProjects P
LEFT OUTER JOIN tblPJTProjectJobs J ON J.ProjectID = P.ProjectID AND J.Job = ''
LEFT OUTER JOIN tblPJTLookup LS ON LS.LookupCat = 'Status' AND LS.LookupKey = P.Status;

CREATE VIEW vwPJTSales_Projects AS
SELECT P.ProjectID, P.Title, P.Client, P.CRoleID, J.Type, LT.Description AS TypeDesc,
       P.Status AS Sts, COALESCE(LS.Description, P.Status) AS Status, LS.DispOrder AS Phase, P.StatusDate,
       P.EstValue, P.DragOnSales, P.EstSaleClosure, P.Source, P.EstSaleConfidence, LC.Description AS Confidence,
       J.Remarks, P.CreatedBy, P.CreatedDate
FROM tblPJTProjects P
LEFT OUTER JOIN tblPJTProjectJobs J ON J.ProjectID = P.ProjectID AND J.Job = ''
LEFT OUTER JOIN tblPJTLookup LT ON LT.LookupCat = 'ProjectType' AND LT.LookupKey = J.Type
LEFT OUTER JOIN tblPJTLookup LS ON LS.LookupCat = 'Status' AND LS.LookupKey = P.Status
LEFT OUTER JOIN tblPJTLookup LC ON LC.LookupCat = 'Confidence' AND LC.LookupKey = P.EstSaleConfidence::text;

CREATE VIEW vwCtcPRoles AS
SELECT R.RoleID, R.PersonID, PE.LoginID, PE.DisplayName, R.Organisation, R.Tel1, R.Tel2, R.Mobile, R.Email1, R.Email2
FROM tblCtcRoles R
LEFT OUTER JOIN tblCtcPersons PE ON PE.PersonID = R.PersonID;

CREATE VIEW vwPJTProjectRoles AS
SELECT PR.ProjectID, PR.Job, PR.RoleID, R.PersonID, PE.LoginID, PE.DisplayName, R.Organisation,
       COALESCE(RT.Description, PR.RoleType) AS RoleType, PR.RoleType AS RoleTypeKey,
       CASE WHEN P.CRoleID = PR.RoleID THEN 1 ELSE 0 END AS PriContact, PR.Description
FROM tblPJTProjectRoles PR
LEFT OUTER JOIN tblPJTProjects P ON P.ProjectID = PR.ProjectID
LEFT OUTER JOIN tblCtcRoles R ON R.RoleID = PR.RoleID
LEFT OUTER JOIN tblCtcPersons PE ON PE.PersonID = R.PersonID
LEFT OUTER JOIN tblPJTLookup RT ON RT.LookupCat = 'RType' AND RT.LookupKey = PR.RoleType;

CREATE VIEW vwPJTEventRoles AS
SELECT E.Event, E.EventStartDate, E.ProjectID, E.Job, E.ContactID, E.RoleID
FROM tblPJTEvents E;

CREATE VIEW vwPJTTaskRoles AS
SELECT T.RoleID, T.ProjectID, T.Job, T.OStatus, T.TaskDueDate
FROM tblPJTTasks T;

CREATE VIEW vwPJTSecLogins AS
SELECT L.LoginID, L.UserName, L.DispName
FROM tblSecLogins L;

-- the project picker's search table (ProjectPicker.asmx)
CREATE VIEW tblPJTProjectsSearch1 AS
SELECT P.ProjectID,
       (P.ProjectID || ' ' || COALESCE(P.Title, '') || COALESCE(' - ' || P.Client, ''))::citext AS SearchText,
       LS.DispOrder AS StatusIndex
FROM tblPJTProjects P
LEFT OUTER JOIN tblPJTLookup LS ON LS.LookupCat = 'Status' AND LS.LookupKey = P.Status;

CREATE VIEW vwBPRecMainListing AS
SELECT M.FinCenter, M.RecType, M.RecID, M.RecDate, M.Recipient, M.RecTitle, M.IssuedBy, M.Status, M.StatusDate,
       COALESCE((SELECT SUM(I.Amount) FROM tblBPRecItems I WHERE I.RecID = M.RecID), 0)::numeric(19,4) AS Main_PhaseGrandTotal,
       M.LastModifiedDate
FROM tblBPRecMain M;

CREATE VIEW vwBPRecMainAmtCalcInvoice AS
SELECT M.RecID,
       (COALESCE((SELECT SUM(I.Amount) FROM tblBPRecItems I WHERE I.RecID = M.RecID), 0) - M.AmountPaid)::numeric(19,4) AS Remainder
FROM tblBPRecMain M
WHERE M.RecType = 'I';

CREATE VIEW vwBPQuoteAmtCalc AS
SELECT Q.RecID,
       COALESCE((SELECT SUM(I.Amount) FROM tblBPRecItems I WHERE I.RecID = Q.RecID), 0)::numeric(19,4) AS GrandTotal
FROM tblBPQuotes Q;

CREATE VIEW vwBPInvoiceAmtCalc AS
SELECT V.RecID,
       (COALESCE((SELECT SUM(I.Amount) FROM tblBPRecItems I WHERE I.RecID = V.RecID), 0) - V.AmountPaid)::numeric(19,4) AS Remainder
FROM tblBPInvoices V;
