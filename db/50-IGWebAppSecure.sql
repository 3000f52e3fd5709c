-- Tables of the IGWebAppSecure stand-in (stubs/IGWebAppSecure).
-- tblSecPageAccess: page access for Main.CheckMyAccess(PagePath). A page (path as the code passes it,
-- e.g. '/iProject/Projects/PJTListing(Admin).aspx') with no rows is open to every signed-in login; a page
-- with rows only to logins whose roles carry one of its tags (tblCtcRoleTags.TagName).
-- tblSecAuditLog: audit rows written by Main.LogChanges(Table, Key, Action) with the current LoginID.

CREATE TABLE tblSecPageAccess (
    PagePath citext NOT NULL,
    TagName  citext NOT NULL,
    PRIMARY KEY (PagePath, TagName)
);

CREATE TABLE tblSecAuditLog (
    LogID     serial PRIMARY KEY,
    LogDate   timestamp NOT NULL DEFAULT now(),
    LoginID   integer,
    TableName citext,
    RecKey    citext,
    Action    citext
);

-- The admin listings and funnels are for project admins (role tag PJTAdmin).
INSERT INTO tblSecPageAccess (PagePath, TagName) VALUES
    ('/iProject/Projects/PJTListing(Admin).aspx', 'PJTAdmin'),
    ('/iProject/Projects/SalesListing(Admin).aspx', 'PJTAdmin'),
    ('/iProject/Projects/SalesFunnel(Admin).aspx', 'PJTAdmin');
