-- Tables of the iCtcFinance stand-in (stubs/iCtcFinance modBPFinance): business records (tblBPRecMain and
-- tblBPRecItems, in 10-schema.sql) checked out for editing. CheckOutRecord / CheckOutAndConvertRecord copy a
-- record (or template) with its items into a temp record and return its TempID (the editor's
-- BPEditMain.aspx?TempID=); TempRecordUpdate1 ties it to a project and a target role.

CREATE TABLE tblBPRecMainTemp (
    TempID         serial PRIMARY KEY,
    CheckOutKey    citext UNIQUE,                           -- set at check-out to find the new row
    SrcRecID       citext,                                  -- the record or template checked out
    RecID          citext,                                  -- the record edited; '' = a new record
    ConvertFrom    citext,                                  -- the source record of a conversion
    RecType        citext,
    FinCenter      citext,
    RecTitle       citext,
    Recipient      citext,
    ProjectID      citext,
    ProjectType    citext,
    TargetID       integer,                                 -- target role (tblCtcRoles.RoleID)
    TargetObject   citext,                                  -- the target's display name
    Status         citext,
    CheckedOutBy   integer,                                 -- tblSecLogins.LoginID
    CheckedOutDate timestamp NOT NULL DEFAULT now()
);

CREATE TABLE tblBPRecItemsTemp (
    TempItemID  serial PRIMARY KEY,
    TempID      integer NOT NULL REFERENCES tblBPRecMainTemp (TempID) ON DELETE CASCADE,
    ProjectID   citext,
    Description citext,
    Amount      numeric(19,4) NOT NULL DEFAULT 0
);
