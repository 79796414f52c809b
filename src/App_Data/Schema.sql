-- The page's database, in SQLite (the start command makes data/security.db from this file).
CREATE TABLE UserAccounts (
    UserID TEXT PRIMARY KEY,
    FullName TEXT NOT NULL,
    EmailAddress TEXT
);

-- ADSecurityGroup: 1 for an Active Directory security group, 0 for a local one
CREATE TABLE SecurityGroups (
    SecurityGroupID INTEGER PRIMARY KEY,
    SecurityGroupName TEXT NOT NULL,
    Description TEXT,
    ADSecurityGroup BIT NOT NULL DEFAULT 0
);

CREATE TABLE SecurityGroupMembers (
    SecurityGroupID INTEGER NOT NULL REFERENCES SecurityGroups,
    UserID TEXT NOT NULL REFERENCES UserAccounts,
    PRIMARY KEY (SecurityGroupID, UserID)
);

-- Folders (Folder = 1) and password lists, in one tree; SiteID 0 is the Internal site location
CREATE TABLE PasswordLists (
    PasswordListID INTEGER PRIMARY KEY,
    PasswordList TEXT NOT NULL,
    ParentID INTEGER REFERENCES PasswordLists,
    Folder BIT NOT NULL DEFAULT 0,
    ManualFolderPermissions BIT NOT NULL DEFAULT 0,
    PropagatePermissions BIT NOT NULL DEFAULT 0,
    SiteID INTEGER NOT NULL DEFAULT 0
);

-- Access entries of a user account or a security group: Permissions V (View), M (Modify), A (Admin) or G (Guest)
CREATE TABLE PasswordListACL (
    PasswordListACLID INTEGER PRIMARY KEY,
    PasswordListID INTEGER NOT NULL REFERENCES PasswordLists,
    UserID TEXT REFERENCES UserAccounts,
    SecurityGroupID INTEGER REFERENCES SecurityGroups,
    Permissions TEXT NOT NULL,
    MobileAccess BIT NOT NULL DEFAULT 0,
    AccessExpiresAt DATETIME
);

-- A grid's saved layout: its page size, 0 for all rows
CREATE TABLE GridSettings (
    UserID TEXT NOT NULL,
    GridName TEXT NOT NULL,
    ScreenResolution TEXT NOT NULL,
    PageSize INTEGER NOT NULL,
    PRIMARY KEY (UserID, GridName, ScreenResolution)
);
