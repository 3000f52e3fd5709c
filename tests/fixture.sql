-- Test data, loaded by test.sh after a fresh start (PostgreSQL, as db/ is).
-- Logins: 1 admin (seed, project admin), 2 ed (edits and views 9001, sales person on it, tag Sales),
-- 3 vw (views 9001 only), 4 no (nothing). Projects: 9001 Alpha (GEN, quoted sale, client Acme),
-- 9002 Beta (EVT, in progress). Field Info\Budget (currency) on GEN, editable by tag Sales.
INSERT INTO tblSecLogins (LoginID, UserName, DispName) VALUES (2, 'ed', 'Ed Editor'), (3, 'vw', 'Vic Viewer'), (4, 'no', 'Nora Nobody');
INSERT INTO tblCtcPersons (PersonID, LoginID, EntityType, DisplayName) VALUES
    (2, 2, 'I', 'Ed Editor'), (3, 3, 'I', 'Vic Viewer'), (4, 4, 'I', 'Nora Nobody'), (100, NULL, 'I', 'John Tan');
INSERT INTO tblCtcRoles (RoleID, PersonID, Organisation, Email1) VALUES
    (2, 2, NULL, 'ed@example.test'), (3, 3, NULL, 'vw@example.test'), (4, 4, NULL, 'no@example.test'),
    (100, 100, 'Acme Pte Ltd', 'acme@example.test');
INSERT INTO tblCtcRoleTags (RoleID, TagName) VALUES (2, 'Sales'), (3, 'Viewers');
INSERT INTO tblPJTLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('ProjectType', 'EVT', 'Event', 2);

INSERT INTO tblPJTProjects (ProjectID, Title, Client, CRoleID, Status, StatusDate, EstValue, DragOnSales, EstSaleClosure, EstSaleConfidence, CreatedBy) VALUES
    ('9001', 'Alpha', 'Acme Pte Ltd', 100, 'QTD', date_trunc('month', localtimestamp), 1000, 200, date_trunc('month', localtimestamp) + interval '1 month 14 days', 50, 1),
    ('9002', 'Beta', 'Acme Pte Ltd', 100, 'WIP', date_trunc('month', localtimestamp), 5000, NULL, NULL, NULL, 1);
INSERT INTO tblPJTProjectJobs (ProjectID, Job, Type, Remarks) VALUES ('9001', '', 'GEN', 'First sale'), ('9002', '', 'EVT', 'An event');
INSERT INTO tblPJTStatusLog (ProjectID, Status, DateEffFrom, CreatedBy) SELECT ProjectID, Status, StatusDate, 1 FROM tblPJTProjects;
INSERT INTO tblPJTProjectRoles (ProjectID, Job, RoleID, RoleType) VALUES
    ('9001', '', 100, 'Client'), ('9001', '', 2, 'SalesPerson'), ('9002', '', 100, 'Client');
INSERT INTO tblPJTProjectSecurity (ProjectID, ModName, Permission, Target) VALUES
    ('9001', 'iProject', 2, 'c{ed}'), ('9001', 'iProject', 4, 'c{ed};c{vw}'),
    ('9001', 'Sales', 2, 'c{ed}'), ('9001', 'Sales', 4, 'c{ed};c{vw}');

INSERT INTO tblPJTFieldNames (FieldName, FieldType, DispOrder) VALUES ('Info\Budget', 3, 1);
INSERT INTO tblPJTTypeFieldNames (ProjectType, FieldName) VALUES ('GEN', 'Info\Budget');
INSERT INTO tblPJTFieldNamesSecurity (FieldName, TagName, Permission) VALUES ('Info\Budget', 'Sales', 2), ('Info\Budget', 'Sales', 4);
INSERT INTO tblPJTProjectData (ProjectID, Job, FieldName, FieldData, CreatedBy) VALUES ('9001', '', 'Info\Budget', '$1,500.00', 1);

-- Stage notifications, roles, security, files, other modules' tabs: login 41 tc4 "Tina Consultant"
-- (personal role 4101 with email and tel) has Security, Edit and View on project 9401 Delta (GEN, quoted; primary
-- client Mary Lim of Lim Holdings, a second client Ken Lim, sales person Tina). 9401 has a confirmed quote Q9401 and
-- an issued invoice I9401 (1200 due, 200 paid, overdue). Template A11:Tours (iProject; first in the list)
-- is editable by tc4. Project 9402 Epsilon (GEN, quoted; primary client Mary Lim) is for the role and security
-- pages, which change it (tc4 has Security, Edit and View on it).
-- Module tab PJ.iTask4 (tab key 9411) has sub-tabs Open and All for tag Sales4 only.
INSERT INTO tblSecLogins (LoginID, UserName, DispName) VALUES (41, 'tc4', 'Tina Consultant');
INSERT INTO tblCtcPersons (PersonID, LoginID, EntityType, DisplayName) VALUES
    (4101, 41, 'I', 'Tina Consultant'), (4110, NULL, 'I', 'Mary Lim'), (4111, NULL, 'I', 'Ken Lim'), (4112, NULL, 'I', 'Sam Ong');
INSERT INTO tblCtcRoles (RoleID, PersonID, Organisation, Email1, Tel1) VALUES
    (4101, 4101, NULL, 'tina@example.test', '+65 6000 4101'), (4110, 4110, 'Lim Holdings', 'mary@example.test', NULL),
    (4111, 4111, 'Lim Holdings', 'ken@example.test', NULL), (4112, 4112, NULL, 'sam@example.test', NULL);
INSERT INTO tblCtcRoleTags (RoleID, TagName) VALUES (4101, 'Sales4');
INSERT INTO tblPJTProjects (ProjectID, Title, Client, CRoleID, Status, StatusDate, CreatedBy) VALUES
    ('9401', 'Delta', 'Lim Holdings', 4110, 'QTD', date_trunc('month', localtimestamp), 41),
    ('9402', 'Epsilon', 'Lim Holdings', 4110, 'QTD', date_trunc('month', localtimestamp), 41);
INSERT INTO tblPJTProjectJobs (ProjectID, Job, Type, Remarks) VALUES ('9401', '', 'GEN', 'Tour'), ('9402', '', 'GEN', 'Cruise');
INSERT INTO tblPJTProjectRoles (ProjectID, Job, RoleID, RoleType) VALUES
    ('9401', '', 4110, 'Client'), ('9401', '', 4111, 'Client'), ('9401', '', 4101, 'SalesPerson'), ('9402', '', 4110, 'Client');
INSERT INTO tblPJTProjectSecurity (ProjectID, ModName, Permission, Target) VALUES
    ('9401', 'iProject', 1, 'c{tc4}'), ('9401', 'iProject', 2, 'c{tc4}'), ('9401', 'iProject', 4, 'c{tc4}'),
    ('9401', 'Sales', 1, 'c{tc4}'), ('9401', 'Sales', 2, 'c{tc4}'), ('9401', 'Sales', 4, 'c{tc4}'),
    ('9402', 'iProject', 1, 'c{tc4}'), ('9402', 'iProject', 2, 'c{tc4}'), ('9402', 'iProject', 4, 'c{tc4}'),
    ('9402', 'Sales', 1, 'c{tc4}'), ('9402', 'Sales', 2, 'c{tc4}'), ('9402', 'Sales', 4, 'c{tc4}');
INSERT INTO tblBPRecMain (RecID, RecType, ProjectID, Status, AmountPaid) VALUES
    ('Q9401', 'Q', '9401', 'Confirmed', 0), ('I9401', 'I', '9401', 'Issued', 200);
INSERT INTO tblBPRecItems (RecID, ProjectID, Description, Amount) VALUES ('Q9401', '9401', 'Tour', 1400), ('I9401', '9401', 'Tour', 1400);
INSERT INTO tblBPInvoices (RecID, PayByDate, ProjectName, AmountPaid) VALUES ('I9401', localtimestamp - interval '7 days', '9401', 200);
INSERT INTO tblPJTTemplateSecurity (TemplateID, ModName, Permission, Target) VALUES
    ('A11:Tours', 'iProject', 1, 'c{tc4}'), ('A11:Tours', 'iProject', 2, 'c{tc4}'), ('A11:Tours', 'iProject', 3, 'c{tc4}'), ('A11:Tours', 'iProject', 4, 'c{tc4}');
INSERT INTO tblMainTabs (Module, TabKey, TabName, Url, DispOrder) VALUES
    ('PJ.iTask4', 9411, 'Tasks', '/iTask/Tasks.aspx', 1),
    ('PJ.iTask4.9411', 1, 'Open', '/iTask/TaskList.aspx?Open=1', 1), ('PJ.iTask4.9411', 2, 'All', '/iTask/TaskList.aspx', 2);
INSERT INTO tblMainTabAC (Module, TagName) VALUES ('PJ.iTask4.9411', 'Sales4');
INSERT INTO tblPJTLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('RTypeModule', 'iTask4', 'SalesPerson', 1);
-- Module tab PJ.iDoc4 (tab key 9412) has a single sub-tab, Mine, for tag Sales4.
INSERT INTO tblMainTabs (Module, TabKey, TabName, Url, DispOrder) VALUES ('PJ.iDoc4', 9412, 'Docs', '/iDoc/Docs.aspx', 2), ('PJ.iDoc4.9412', 1, 'Mine', '/iDoc/DocList.aspx', 1);
INSERT INTO tblMainTabAC (Module, TagName) VALUES ('PJ.iDoc4.9412', 'Sales4');
INSERT INTO tblPJTLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('RTypeModule', 'iDoc4', 'SalesPerson', 2);
-- Stage-tree grid, sales outlook, sales/project report, a contact's projects: login 941 zoe (person
-- Zoe Zircon, role 941, no tags) is the sales person on 9941 and 9943; contact Zack Quartz (person 942, role 942 of
-- Zircon Ltd) is the client on 9941-9946. Sales closures fall in 2091 (Jan: 9941 + 9942, Mar 31: 9943, Apr: 9945)
-- and 9944 is in production; 9946 is closed; 9950-9957 are bare prospects, so "Zircon" in Sales has 12 rows.
INSERT INTO tblSecLogins (LoginID, UserName, DispName) VALUES (941, 'zoe', 'Zoe Zircon');
INSERT INTO tblCtcPersons (PersonID, LoginID, EntityType, DisplayName) VALUES (941, 941, 'I', 'Zoe Zircon'), (942, NULL, 'I', 'Zack Quartz');
INSERT INTO tblCtcRoles (RoleID, PersonID, Organisation, Email1) VALUES (941, 941, NULL, 'zoe@example.test'), (942, 942, 'Zircon Ltd', 'zack@example.test');
INSERT INTO tblPJTProjects (ProjectID, Title, Client, CRoleID, Status, StatusDate, EstValue, DragOnSales, EstSaleClosure, EstSaleConfidence, CreatedBy) VALUES
    ('9941', 'Zircon One', 'Zircon Ltd', 942, 'PRS', '2090-11-05', 100, 10, '2091-01-10', 50, 1),
    ('9942', 'Zircon Two', 'Zircon Ltd', 942, 'QTD', '2090-11-20', 50, 5, '2091-01-25', 75, 1),
    ('9943', 'Zircon Three', 'Zircon Ltd', 942, 'QTD', '2090-12-01', 70, NULL, '2091-03-31', 50, 1),
    ('9944', 'Zircon Four', 'Zircon Ltd', 942, 'WIP', '2090-12-10', 999, 99, '2091-02-14', 50, 1),
    ('9945', 'Zircon Five', 'Zircon Ltd', 942, 'PRS', '2090-12-15', 30, 3, '2091-04-01', 50, 1),
    ('9946', 'Zircon Six', 'Zircon Ltd', 942, 'DONE', '2090-12-20', NULL, NULL, NULL, NULL, 1);
INSERT INTO tblPJTProjects (ProjectID, Title, Status, StatusDate, CreatedBy)
    SELECT g::text, 'Zircon Bulk ' || g, 'PRS', '2090-10-01', 1 FROM generate_series(9950, 9957) AS g;
INSERT INTO tblPJTProjectJobs (ProjectID, Job, Type)
    SELECT ProjectID, '', CASE WHEN ProjectID = '9942' THEN 'EVT' ELSE 'GEN' END FROM tblPJTProjects WHERE ProjectID ~ '^99(4[1-6]|5[0-7])$';
INSERT INTO tblPJTProjectRoles (ProjectID, Job, RoleID, RoleType)
    SELECT ProjectID, '', 942, 'Client' FROM tblPJTProjects WHERE ProjectID ~ '^994[1-6]$';
INSERT INTO tblPJTProjectRoles (ProjectID, Job, RoleID, RoleType) VALUES ('9941', '', 941, 'SalesPerson'), ('9943', '', 941, 'SalesPerson');
-- Dashboards, funnels, listings, downloads, duplicate and delete: login 81 sam8 "Sam Seller" is the sales
-- person on 11 sales 9801-9811 (9801-9803 quoted, 9802 an event, the rest prospects); login 82 tess8 "Tess Lead"
-- (tag Team8, which the admin listings and funnels let in) views them all and is herself the sales person on 9812 (quoted); login 83 pat8 "Pat Producer" is the
-- project manager of 9821 (in progress) and 9822 (completed), which tag Team8 views too. 4 no sees none.
-- Login 84 dan8 "Dan Dupe" has no projects of its own: the duplicate and delete tests make theirs.
INSERT INTO tblSecLogins (LoginID, UserName, DispName) VALUES (81, 'sam8', 'Sam Seller'), (82, 'tess8', 'Tess Lead'), (83, 'pat8', 'Pat Producer'), (84, 'dan8', 'Dan Dupe');
INSERT INTO tblCtcPersons (PersonID, LoginID, EntityType, DisplayName) VALUES
    (8101, 81, 'I', 'Sam Seller'), (8102, 82, 'I', 'Tess Lead'), (8103, 83, 'I', 'Pat Producer'), (8104, 84, 'I', 'Dan Dupe');
INSERT INTO tblCtcRoles (RoleID, PersonID, Organisation, Email1) VALUES
    (8101, 8101, NULL, 'sam@example.test'), (8102, 8102, NULL, 'tess@example.test'), (8103, 8103, NULL, 'pat@example.test'), (8104, 8104, NULL, 'dan@example.test');
INSERT INTO tblCtcRoleTags (RoleID, TagName) VALUES (8102, 'Team8');
INSERT INTO tblSecPageAccess (PagePath, TagName) SELECT PagePath, 'Team8' FROM tblSecPageAccess;
INSERT INTO tblPJTProjects (ProjectID, Title, Client, Status, StatusDate, EstValue, CreatedBy)
    SELECT g::text, 'Sale ' || g, 'Buyer ' || g, CASE WHEN g <= 9803 THEN 'QTD' ELSE 'PRS' END, '2090-01-01', g - 9800, 81 FROM generate_series(9801, 9811) AS g;
INSERT INTO tblPJTProjects (ProjectID, Title, Status, StatusDate, CreatedBy) VALUES
    ('9812', 'Tess Own', 'QTD', '2090-01-01', 82), ('9821', 'Gala Build', 'WIP', '2090-01-01', 83), ('9822', 'Old Fair', 'DONE', '2090-01-01', 83);
INSERT INTO tblPJTProjectJobs (ProjectID, Job, Type)
    SELECT ProjectID, '', CASE WHEN ProjectID = '9802' THEN 'EVT' ELSE 'GEN' END FROM tblPJTProjects WHERE ProjectID BETWEEN '9801' AND '9822';
INSERT INTO tblPJTStatusLog (ProjectID, Status, DateEffFrom, CreatedBy) SELECT ProjectID, Status, StatusDate, 1 FROM tblPJTProjects WHERE ProjectID BETWEEN '9801' AND '9822';
INSERT INTO tblPJTProjectRoles (ProjectID, Job, RoleID, RoleType)
    SELECT ProjectID, '', CASE WHEN ProjectID < '9812' THEN 8101 WHEN ProjectID = '9812' THEN 8102 ELSE 8103 END,
           CASE WHEN ProjectID <= '9812' THEN 'SalesPerson' ELSE 'PM' END FROM tblPJTProjects WHERE ProjectID BETWEEN '9801' AND '9822';
INSERT INTO tblPJTProjectSecurity (ProjectID, ModName, Permission, Target)
    SELECT ProjectID, M, Pm, CASE WHEN ProjectID = '9812' THEN 'c{tess8}' WHEN ProjectID < '9812' THEN 'c{sam8};t{Team8}' ELSE 'c{pat8};t{Team8}' END
    FROM tblPJTProjects, (VALUES ('iProject', 4), ('Sales', 4)) AS S (M, Pm) WHERE ProjectID BETWEEN '9801' AND '9822';
-- New project, viewer, header, custom fields, comms, estimates, stage.
-- Type T10 with one field of each type (category Spec), editable by tag Sales, viewable by Sales and Viewers;
-- the admin's tag may edit Spec\Price and Spec\Code (new-project form). Person 1010 without login for roles.
-- Projects (ed edits and views, vw views, no roles for them): I10-M PJTMain, I10-N PJTMain2, I10-S SalesInfo (quotes
-- of $650 and a cancelled one), I10-U stage change, I10-T related records: quote I10-Q1, template I10-QT for tag Sales,
-- conversions to X10 (open to nobody) and, decided by spBP_GetConvButton, to Y10 (open to tag Sales).
INSERT INTO tblPJTLookup (LookupCat, LookupKey, Description, DispOrder) VALUES
    ('ProjectType', 'T10', 'Typed fields', 10),
    ('FieldDataValueList', 'Spec\Colour', 'Red|Green|Blue', 1);
INSERT INTO tblCtcPersons (PersonID, LoginID, EntityType, DisplayName) VALUES (1010, NULL, 'I', 'Sam Seller');
INSERT INTO tblCtcRoles (RoleID, PersonID, Organisation, Email1) VALUES (1010, 1010, NULL, 'sam@example.test');
INSERT INTO tblPJTFieldNames (FieldName, FieldType, DispOrder)
SELECT 'Spec\' || F.Name, F.FieldType, 10 + F.FieldType FROM (VALUES ('Start', 1), ('Qty', 2), ('Price', 3), ('Due', 4),
    ('Colour', 5), ('Notes', 6), ('Code', 7)) AS F (Name, FieldType);
INSERT INTO tblPJTTypeFieldNames (ProjectType, FieldName) SELECT 'T10', FieldName FROM tblPJTFieldNames WHERE FieldName LIKE 'Spec\\%';
INSERT INTO tblPJTFieldNamesSecurity (FieldName, TagName, Permission)
SELECT FieldName, T.TagName, T.Permission FROM tblPJTFieldNames
CROSS JOIN (VALUES ('Sales', 2), ('Sales', 4), ('Viewers', 4)) AS T (TagName, Permission) WHERE FieldName LIKE 'Spec\\%'
UNION ALL SELECT F, 'PJTAdmin', 2 FROM (VALUES ('Spec\Price'), ('Spec\Code')) AS A (F);

INSERT INTO tblPJTProjects (ProjectID, Title, Client, CRoleID, Status, StatusDate, EstValue, DragOnSales, EstSaleClosure, EstSaleConfidence, CreatedBy)
SELECT P.ID, P.Title, 'Acme Pte Ltd', 100, P.Status, DATE '2025-01-06', 300, NULL, NULL, 25, 1
FROM (VALUES ('I10-M', 'Main ten', 'QTD'), ('I10-N', 'Main two', 'QTD'), ('I10-S', 'Sale ten', 'QTD'), ('I10-T', 'Stage ten', 'QTD'),
             ('I10-U', 'Stage move', 'QTD'))
     AS P (ID, Title, Status);
INSERT INTO tblPJTProjectJobs (ProjectID, Job, Type, Remarks) SELECT ProjectID, '', 'T10', 'Issue ten' FROM tblPJTProjects WHERE ProjectID LIKE 'I10-%';
INSERT INTO tblPJTStatusLog (ProjectID, Status, DateEffFrom, CreatedBy) SELECT ProjectID, Status, StatusDate, 1 FROM tblPJTProjects WHERE ProjectID LIKE 'I10-%';
INSERT INTO tblPJTProjectRoles (ProjectID, Job, RoleID, RoleType) SELECT ProjectID, '', 100, 'Client' FROM tblPJTProjects WHERE ProjectID LIKE 'I10-%';
INSERT INTO tblPJTProjectSecurity (ProjectID, ModName, Permission, Target)
SELECT P.ProjectID, M.ModName, S.Permission, S.Target FROM tblPJTProjects P
CROSS JOIN (VALUES ('iProject'), ('Sales')) AS M (ModName)
CROSS JOIN (VALUES (2, 'c{ed}'), (4, 'c{ed};c{vw}')) AS S (Permission, Target) WHERE P.ProjectID LIKE 'I10-%';
INSERT INTO tblPJTProjectData (ProjectID, Job, FieldName, FieldData, CreatedBy)
SELECT 'I10-M', '', F.Name, F.Data, 1 FROM (VALUES ('Spec\Start', '5 Jan 2025'), ('Spec\Qty', '3'), ('Spec\Price', '$10.00'),
    ('Spec\Due', '6 Jan 2025 09:30 AM'), ('Spec\Colour', 'Green'), ('Spec\Notes', 'Bring tools'), ('Spec\Code', 'S1234567A')) AS F (Name, Data);

INSERT INTO tblBPLookup (LookupCat, LookupKey, Description, DispOrder) VALUES
    ('QStatus', 'Draft', 'Draft', 1), ('QStatus', 'Confirmed', 'Confirmed', 2), ('QStatus', 'Cancelled', 'Cancelled', 3),
    ('RecType', 'Q', 'Quote', 1), ('RecType', 'Y10', 'Voucher', 2)
ON CONFLICT DO NOTHING;
INSERT INTO tblBPRecMain (RecID, RecType, FinCenter, RecDate, Recipient, RecTitle, IssuedBy, ProjectID, Status, StatusDate) VALUES
    ('I10-Q1', 'Q', 'SG', DATE '2025-01-07', 'Acme Pte Ltd', 'Stage quote', 'Ed Editor', 'I10-T', 'Draft', DATE '2025-01-07'),
    ('I10-QT', 'Q', 'SG', NULL, NULL, 'TMPL:Ten quote', NULL, NULL, NULL, NULL);
INSERT INTO tblBPRecItems (RecID, ProjectID, Description, Amount) VALUES ('I10-Q1', 'I10-T', 'Tents', 750), ('I10-QT', NULL, 'Item', 1),
    ('I10-SQ', 'I10-S', 'Chairs', 400), ('I10-SQ', 'I10-S', 'Tables', 250), ('I10-SX', 'I10-S', 'Stage', 900);
INSERT INTO tblBPQuotes (RecID, ProjectName, Status) VALUES ('I10-SQ', 'I10-S', 'Confirmed'), ('I10-SX', 'I10-S', 'Cancelled');
INSERT INTO tblBPRecMainTemplates (RecID, RecType) VALUES ('I10-QT', 'Q');
INSERT INTO tblBPRecTypeSecurity (RecType, TagName, Permission) VALUES ('Q', 'Sales', 1), ('Q', 'Sales', 2), ('Y10', 'Sales', 2);
INSERT INTO tblMainTabs (Module, TabKey, TabName, Url, DispOrder, CustomData1, CustomData2) VALUES
    ('BPView.Q', 1, 'View', 'BPView.aspx', 1, NULL, NULL), ('BPPrint.Q', 1, 'Print', 'BPPrint.aspx', 1, NULL, NULL),
    ('BPConv.Q', 1010, 'To X10', NULL, 1010, 'X10', NULL), ('BPConv.Q', 1011, NULL, NULL, 1011, 'Y10', 'spBP_GetConvButton')
ON CONFLICT DO NOTHING;
-- Pickers, ProjectPicker.asmx, JSON.ashx, the module's public calls: login 1201 pk12 (person and role 1201,
-- tag Pick12), who sees only the projects these tests make and remove themselves (IDs T12...).
INSERT INTO tblSecLogins (LoginID, UserName, DispName) VALUES (1201, 'pk12', 'Pia Picker');
INSERT INTO tblCtcPersons (PersonID, LoginID, EntityType, DisplayName) VALUES (1201, 1201, 'I', 'Pia Picker');
INSERT INTO tblCtcRoles (RoleID, PersonID, Organisation, Email1) VALUES (1201, 1201, NULL, 'pia@example.test');
INSERT INTO tblCtcRoleTags (RoleID, TagName) VALUES (1201, 'Pick12');
