-- Tables of the PostgreSQL data store (DataProvider/ProviderType=postgresql).
-- Run once against the database named in DataProvider/PostgreSqlConnectionString, e.g.
--   psql "host=127.0.0.1 dbname=requestmanager user=rm_test" -f Database/PostgreSQL/CreateTables.sql
-- The tables go into the connection's current schema; running the script again changes nothing.
-- Sharing rows have no foreign key to Rqm_DataRequests: a full save of the requests deletes and
-- re-inserts every request and the sharing of each request must survive it.

CREATE TABLE IF NOT EXISTS Rqm_Roles (
    Id TEXT NOT NULL PRIMARY KEY,
    Name TEXT NOT NULL,
    CanShareRequest BOOLEAN NOT NULL DEFAULT FALSE,
    CanApproveRequest BOOLEAN NOT NULL DEFAULT FALSE,
    CanSelfApprove BOOLEAN NOT NULL DEFAULT FALSE
);

CREATE TABLE IF NOT EXISTS Rqm_RolePermissions (
    RoleId TEXT NOT NULL REFERENCES Rqm_Roles(Id) ON DELETE CASCADE,
    Menu TEXT NOT NULL,
    Access TEXT NOT NULL,
    PRIMARY KEY (RoleId, Menu)
);

CREATE TABLE IF NOT EXISTS Rqm_Users (
    Username TEXT NOT NULL PRIMARY KEY,
    Email TEXT,
    Disabled BOOLEAN NOT NULL DEFAULT FALSE,
    ExpirationDate TEXT,
    Comments TEXT
);

CREATE TABLE IF NOT EXISTS Rqm_UserRoles (
    Username TEXT NOT NULL REFERENCES Rqm_Users(Username) ON DELETE CASCADE,
    RoleId TEXT NOT NULL REFERENCES Rqm_Roles(Id) ON DELETE CASCADE,
    PRIMARY KEY (Username, RoleId)
);

CREATE TABLE IF NOT EXISTS Rqm_Groups (
    Id TEXT NOT NULL PRIMARY KEY,
    Name TEXT NOT NULL,
    Owner TEXT,
    Visibility TEXT NOT NULL DEFAULT 'private'
);

CREATE TABLE IF NOT EXISTS Rqm_GroupMembers (
    GroupId TEXT NOT NULL REFERENCES Rqm_Groups(Id) ON DELETE CASCADE,
    Username TEXT NOT NULL,
    Access TEXT NOT NULL,
    PRIMARY KEY (GroupId, Username)
);

CREATE TABLE IF NOT EXISTS Rqm_Connections (
    Id TEXT NOT NULL PRIMARY KEY,
    Name TEXT NOT NULL,
    Provider TEXT,
    ConnectionString TEXT,
    Description TEXT
);

CREATE TABLE IF NOT EXISTS Rqm_Files (
    Type TEXT NOT NULL,
    Name TEXT NOT NULL,
    Owner TEXT,
    UpdatedOn TEXT,
    UpdatedBy TEXT,
    PRIMARY KEY (Type, Name)
);

CREATE TABLE IF NOT EXISTS Rqm_DataRequests (
    Key TEXT NOT NULL PRIMARY KEY,
    Title TEXT,
    ExecutionStatus TEXT,
    ReviewStatus TEXT,
    HashKey TEXT,
    LastUpdate TEXT,
    UpdatedBy TEXT,
    Owner TEXT,
    RawRequestXml TEXT NOT NULL
);

CREATE TABLE IF NOT EXISTS Rqm_RequestSharingGroups (
    RequestKey TEXT NOT NULL,
    GroupId TEXT NOT NULL,
    GroupName TEXT,
    PRIMARY KEY (RequestKey, GroupId)
);

CREATE TABLE IF NOT EXISTS Rqm_RequestSharingUsers (
    RequestKey TEXT NOT NULL,
    Username TEXT NOT NULL,
    Access TEXT NOT NULL,
    PRIMARY KEY (RequestKey, Username)
);

CREATE TABLE IF NOT EXISTS Rqm_RequestHistory (
    Id BIGSERIAL PRIMARY KEY,
    Timestamp TEXT,
    RequestKey TEXT,
    Action TEXT,
    ChangedBy TEXT,
    Comment TEXT,
    BeforeJson TEXT,
    AfterJson TEXT
);
