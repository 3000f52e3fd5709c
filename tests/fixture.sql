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

-- Issue 12 (pickers, ProjectPicker.asmx, JSON.ashx, the module's public calls): login 1201 pk12 (person and role 1201,
-- tag Pick12), who sees only the projects the issue's tests make and remove themselves (IDs T12...).
INSERT INTO tblSecLogins (LoginID, UserName, DispName) VALUES (1201, 'pk12', 'Pia Picker');
INSERT INTO tblCtcPersons (PersonID, LoginID, EntityType, DisplayName) VALUES (1201, 1201, 'I', 'Pia Picker');
INSERT INTO tblCtcRoles (RoleID, PersonID, Organisation, Email1) VALUES (1201, 1201, NULL, 'pia@example.test');
INSERT INTO tblCtcRoleTags (RoleID, TagName) VALUES (1201, 'Pick12');
