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

-- Issue 10 (jobs J14-J21: new project, viewer, header, custom fields, comms, estimates, stage).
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
