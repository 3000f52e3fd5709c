-- iProject database (PostgreSQL 15): the plainest rows a first start needs (lookups, stages, security templates,
-- one admin login). PJTConfig (PJTDir, PJTDirRootID) is left out on purpose: iProject.InitModule inserts it.

-- ---------------------------------------------------------------------------------------------------------------
-- tblPJTLookup
-- ---------------------------------------------------------------------------------------------------------------
INSERT INTO tblPJTLookup (LookupCat, LookupKey, Description, DispOrder) VALUES
-- statuses: DispOrder < 0 sales, 0..99 production, >= 100 closed, 101 cancelled
    ('Status', 'PRS', 'Prospect', -20),
    ('Status', 'QTD', 'Quoted', -10),
    ('Status', 'WIP', 'In Progress', 10),
    ('Status', 'DONE', 'Completed', 100),
    ('Status', 'CX', 'Cancelled', 101),
-- project types
    ('ProjectType', 'GEN', 'General', 1),
-- security modules (the lowest DispOrder is the default)
    ('ModName', 'iProject', 'Project', 1),
    ('ModName', 'Sales', 'Sales', 2),
-- permissions (keys compared with the integer Permission columns)
    ('Permission', '1', 'Security', 1),
    ('Permission', '2', 'Edit', 2),
    ('Permission', '3', 'Add', 3),
    ('Permission', '4', 'View', 4),
-- role types; sales-person keys start with SalesP
    ('RType', 'Client', 'Client', 1),
    ('RType', 'SalesPerson', 'Sales Person', 2),
    ('RType', 'PM', 'Project Manager', 3),
-- roles on the new-sale / new-project forms ('REQ' = required)
    ('NSRType', 'Client', 'REQ', 1),
    ('NSRType', 'SalesPerson', '', 2),
    ('NPRType', 'Client', 'REQ', 1),
    ('NPRType', 'PM', '', 2),
-- staff role types (listings' staff column and filters)
    ('RTypeStaff', 'SalesPerson', 'Sales Person', 1),
    ('RTypeStaff', 'PM', 'Project Manager', 2),
-- role types shown on the project overview (always on job ''); Description = picker type
    ('RTypeOverview', 'Client', 'Contact', 1),
-- phases: SQL predicates over vwPJTProjects
    ('Phase', 'Sales', '(Phase < 0)', 1),
    ('Phase', 'Production', '(Phase >= 0 AND Phase < 100)', 2),
    ('Phase', 'Completed', '(Phase >= 100 AND Phase <> 101)', 3),
    ('Phase', 'Cancelled', '(Phase = 101)', 4),
-- aggregate stages: a ready list of quoted stage keys
    ('PjtStagesAggregate', '**Open**', '''PRS'',''QTD'',''WIP''', 1),
-- who sees every project on the home pages (recipient target)
    ('ProjectSecSetting', 'ViewAll', 't{PJTAdmin}', 1),
-- sales confidence (keys equal tblPJTProjects.EstSaleConfidence)
    ('Confidence', '25', '25%', 1),
    ('Confidence', '50', '50%', 2),
    ('Confidence', '75', '75%', 3),
    ('Confidence', '100', '100%', 4),
-- mail notifications: off
    ('EmailNotification', 'SendOnRoleAssigned', '0', 1),
    ('EmailNotification', 'SendOnStatusChanged', '0', 2),
    ('EmailNotification', 'ToRoleType', 'SalesPerson', 3);

-- ---------------------------------------------------------------------------------------------------------------
-- Stage tree: the Status keys under three parents (Sales, Production, Closed)
-- ---------------------------------------------------------------------------------------------------------------
INSERT INTO tblPJTProjectStages (ParentID, ItemKey, Description, DispOrder) VALUES
    (NULL, 'Sales', 'Sales', 1),
    (NULL, 'Production', 'Production', 2),
    (NULL, 'Closed', 'Closed', 3);

INSERT INTO tblPJTProjectStages (ParentID, ItemKey, Description, DispOrder, RelatedBPRecordTypes, StageNotificationURL)
SELECT S.ItemID, V.ItemKey, V.Description, V.DispOrder, V.RecTypes, V.Url
FROM (VALUES ('Sales', 'PRS', 'Prospect', 1, NULL, NULL),
             ('Sales', 'QTD', 'Quoted', 2, 'Q', 'PJTNotifyMsg_C.aspx'),
             ('Production', 'WIP', 'In Progress', 1, NULL, NULL),
             ('Closed', 'DONE', 'Completed', 1, 'I', 'PJTNotifyMsg_I.aspx'),
             ('Closed', 'CX', 'Cancelled', 2, NULL, NULL))
     AS V (Parent, ItemKey, Description, DispOrder, RecTypes, Url)
INNER JOIN tblPJTProjectStages S ON S.ItemKey = V.Parent
ORDER BY S.ItemID, V.DispOrder;

-- ---------------------------------------------------------------------------------------------------------------
-- Security: project admins, template permission rows, template settings copied into new projects
-- ---------------------------------------------------------------------------------------------------------------
INSERT INTO tblPJTProjectSecurity (ProjectID, ModName, Permission, Target, TagName) VALUES
    ('Sec:SnPAdmin', 'iProject', 1, 't{PJTAdmin}', 'PJTAdmin'),
    ('Default', 'iProject', 2, 't{PJTAdmin}', 'PJTAdmin'),
    ('Default', 'iProject', 4, 't{PJTAdmin}', 'PJTAdmin'),
    ('Tmpl:DefaultPJT', 'iProject', 2, 't{PJTAdmin}', 'PJTAdmin'),
    ('Tmpl:DefaultPJT', 'iProject', 4, 't{PJTAdmin}', 'PJTAdmin');

INSERT INTO tblPJTTemplateSecurity (TemplateID, ModName, Permission, Target)
SELECT T.TemplateID, M.ModName, P.Permission, 'c{creator};t{PJTAdmin}'
FROM (VALUES ('Default'), ('Tmpl:DefaultPJT')) AS T (TemplateID)
CROSS JOIN (VALUES ('iProject'), ('Sales')) AS M (ModName)
CROSS JOIN (VALUES (1), (2), (3), (4)) AS P (Permission);

-- ---------------------------------------------------------------------------------------------------------------
-- The project's tabs (JSON.ashx GenProjectTabs reads Module 'PJ.' + the first ModName)
-- ---------------------------------------------------------------------------------------------------------------
INSERT INTO tblMainTabs (Module, TabKey, TabName, Url, DispOrder) VALUES
    ('PJ.iProject', 1, 'Main', '~/iProject/Projects/PJTMain.aspx', 1),
    ('PJ.iProject', 2, 'Sales', '~/iProject/Projects/SalesInfo.aspx', 2),
    ('PJ.iProject', 3, 'Status', '~/iProject/Projects/PJTStatus.aspx', 3),
    ('PJ.iProject', 4, 'Roles', '~/iProject/Projects/PJTRoles.aspx', 4),
    ('PJ.iProject', 5, 'Files', '~/iProject/Projects/PJTFiles.aspx', 5),
    ('PJ.iProject', 6, 'Security', '~/iProject/Projects/PJTSecurity.aspx', 6),
    ('PJ.iProject', 7, 'Other modules', '~/iProject/Projects/OtherModules.aspx', 7);

-- ---------------------------------------------------------------------------------------------------------------
-- Serial numbers (month rows of the sales outlook)
-- ---------------------------------------------------------------------------------------------------------------
INSERT INTO tblCtcSerialNo (sno) SELECT g FROM generate_series(1, 120) AS g;

-- ---------------------------------------------------------------------------------------------------------------
-- Admin login 1 'admin': person, individual role, role tag PJTAdmin (on the Sec:SnPAdmin row)
-- ---------------------------------------------------------------------------------------------------------------
INSERT INTO tblSecLogins (LoginID, UserName, DispName) VALUES (1, 'admin', 'Administrator');
INSERT INTO tblCtcPersons (PersonID, LoginID, EntityType, DisplayName) VALUES (1, 1, 'I', 'Administrator');
INSERT INTO tblCtcRoles (RoleID, PersonID, Organisation, Email1) VALUES (1, 1, NULL, 'admin@example.test');
INSERT INTO tblCtcRoleTags (RoleID, TagName) VALUES (1, 'PJTAdmin');
