-- Table of the BizCubeMain and ZenmeRiaMain stand-ins (stubs/BizCubeMain modMainTblCol, stubs/ZenmeRiaMain
-- modMainTblCols): the grid-column configuration of a module. One row per column, shown in DispOrder:
-- DBColName is selected as written (a column of the module's view, e.g. vwPJTSales_Projects for PJT/Listing),
-- ColTitle is its header, OtherData1 names the procedure that saves an edited cell
-- (EXECUTE dbo.<OtherData1> N'key', N'value', '', 'now', LoginID; NULL/'' = read-only), Visible (1/0) marks
-- the columns a SlickGrid shows. The first column of PJT/Listing must be the key, ProjectID.

CREATE TABLE tblMainTblCols (
    ColID      serial PRIMARY KEY,
    Module     citext NOT NULL,                             -- e.g. 'PJT'
    SubModule  citext NOT NULL,                             -- e.g. 'Listing'
    DBColName  citext NOT NULL,
    ColTitle   citext,
    OtherData1 citext,
    Visible    integer NOT NULL DEFAULT 1,
    DispOrder  integer NOT NULL DEFAULT 0
);

INSERT INTO tblMainTblCols (Module, SubModule, DBColName, ColTitle, OtherData1, Visible, DispOrder) VALUES
    ('PJT', 'Listing', 'ProjectID',   'Project ID', NULL, 1, 1),
    ('PJT', 'Listing', 'Title',       'Title',      'spPJT_UpdateTitle', 1, 2),
    ('PJT', 'Listing', 'Client',      'Client',     NULL, 1, 3),
    ('PJT', 'Listing', 'Type',        'Type',       'spPJT_UpdateType', 1, 4),
    ('PJT', 'Listing', 'Status',      'Status',     NULL, 1, 5),
    ('PJT', 'Listing', 'Sts',         'Stage Key',  NULL, 0, 6),
    ('PJT', 'Listing', 'CreatedDate', 'Created',    NULL, 1, 7);
