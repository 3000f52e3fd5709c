-- Tables of the iKnowledgeBase stand-in (stubs/iKnowledgeBase): knowledge-base nuggets and their files.
-- A nugget (InfoID, e.g. tblPJTProjects.InfoID) holds files of its current Version; the files themselves are
-- stored under web.config appSettings "KBFileDir" by the name in StoredName.

CREATE TABLE tblKBNuggets (
    InfoID       serial PRIMARY KEY,
    Title        citext NOT NULL DEFAULT '',
    Keywords     citext NOT NULL DEFAULT '',
    Summary      citext NOT NULL DEFAULT '',                -- at most 1500 characters
    Version      citext NOT NULL DEFAULT '1',               -- the version new files go to
    CreatedBy    integer,                                   -- tblSecLogins.LoginID
    CreatedDate  timestamp NOT NULL DEFAULT now(),
    ModifiedBy   integer,
    ModifiedDate timestamp
);

CREATE TABLE tblKBFiles (
    FileID      serial PRIMARY KEY,
    InfoID      integer NOT NULL REFERENCES tblKBNuggets (InfoID),
    Version     citext NOT NULL DEFAULT '1',
    FileName    citext NOT NULL,                            -- the uploaded file's name
    Details     citext,
    StoredName  citext NOT NULL UNIQUE,                     -- file name in the KBFileDir folder
    FileSize    integer,
    CreatedBy   integer,
    CreatedDate timestamp NOT NULL DEFAULT now(),
    TotalDLs    integer NOT NULL DEFAULT 0,                 -- downloads
    LastDLBy    integer,                                    -- login of the last download
    LastDate    timestamp                                   -- time of the last download
);
CREATE INDEX ix_tblKBFiles_InfoID ON tblKBFiles (InfoID, Version);
