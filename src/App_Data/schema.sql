-- The page's tables, in SQLite.
CREATE TABLE SystemSettings (BaseColor TEXT, BackgroundColor TEXT, SiteURL TEXT);
CREATE TABLE Auditing (AuditingID INTEGER PRIMARY KEY AUTOINCREMENT, AuditDate DATETIME, UserID TEXT, FirstName TEXT, Surname TEXT,
    Activity TEXT, Description TEXT, IPAddress TEXT, PasswordListID INTEGER, PasswordID INTEGER, Platform INTEGER);
CREATE TABLE DebugInfo (DebugInfoID INTEGER PRIMARY KEY AUTOINCREMENT, DebugDateTime DATETIME, Category TEXT, DebugInformation TEXT, EventType TEXT);
