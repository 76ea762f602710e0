CREATE TABLE PasswordLists (PasswordListID INTEGER PRIMARY KEY, PasswordList TEXT NOT NULL);
CREATE TABLE PasswordListPermissions (PasswordListID INTEGER NOT NULL, UserID TEXT NOT NULL, PRIMARY KEY (PasswordListID, UserID));
CREATE TABLE Documents (DocumentID INTEGER PRIMARY KEY, PasswordListID INTEGER NOT NULL, DocumentName TEXT NOT NULL, DocumentDescription TEXT, DocumentContent TEXT, Modified DATETIME);
CREATE TABLE GridSettings (UserID TEXT, GridName TEXT, ScreenResolution TEXT, PageSize INTEGER, PRIMARY KEY (UserID, GridName, ScreenResolution));
CREATE TABLE Auditing (AuditID INTEGER PRIMARY KEY, Activity TEXT, Description TEXT, PasswordListID INTEGER, PasswordID INTEGER, UserID TEXT, Created DATETIME);
CREATE TABLE DebugInfo (DebugID INTEGER PRIMARY KEY, Title TEXT, Details TEXT, Type TEXT, Created DATETIME);
INSERT INTO PasswordLists VALUES (1, 'Web Servers');
INSERT INTO PasswordListPermissions VALUES (1, 'jdoe');
INSERT INTO Documents VALUES (1, 1, 'readme.txt', 'How to reach the servers.', 'Connect through the jump host.', '2026-12-01 09:30:00');
