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

-- Issue 8 (dashboards, funnels, listings, downloads, duplicate and delete): login 81 sam8 "Sam Seller" is the sales
-- person on 11 sales 9801-9811 (9801-9803 quoted, 9802 an event, the rest prospects); login 82 tess8 "Tess Lead"
-- (tag Team8) views them all and is herself the sales person on 9812 (quoted); login 83 pat8 "Pat Producer" is the
-- project manager of 9821 (in progress) and 9822 (completed), which tag Team8 views too. 4 no sees none.
-- Login 84 dan8 "Dan Dupe" has no projects of its own: the duplicate and delete tests make theirs.
INSERT INTO tblSecLogins (LoginID, UserName, DispName) VALUES (81, 'sam8', 'Sam Seller'), (82, 'tess8', 'Tess Lead'), (83, 'pat8', 'Pat Producer'), (84, 'dan8', 'Dan Dupe');
INSERT INTO tblCtcPersons (PersonID, LoginID, EntityType, DisplayName) VALUES
    (8101, 81, 'I', 'Sam Seller'), (8102, 82, 'I', 'Tess Lead'), (8103, 83, 'I', 'Pat Producer'), (8104, 84, 'I', 'Dan Dupe');
INSERT INTO tblCtcRoles (RoleID, PersonID, Organisation, Email1) VALUES
    (8101, 8101, NULL, 'sam@example.test'), (8102, 8102, NULL, 'tess@example.test'), (8103, 8103, NULL, 'pat@example.test'), (8104, 8104, NULL, 'dan@example.test');
INSERT INTO tblCtcRoleTags (RoleID, TagName) VALUES (8102, 'Team8');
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
