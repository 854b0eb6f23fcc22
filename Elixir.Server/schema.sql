INSERT OR IGNORE INTO dbo.Entity_Type (CustomID, Name) VALUES
('client', 'Client'), ('client.contact', 'Client Contact'), ('product.instance', 'Product Instance'),
('product.license', 'Product License'), ('environment', 'Environment'), ('server', 'Server');

CREATE TABLE IF NOT EXISTS ext.Client (EntityID INT NOT NULL, RowID INT NOT NULL, ClientID TEXT COLLATE NOCASE,
PRIMARY KEY (EntityID, RowID));
CREATE TABLE IF NOT EXISTS ext.ClientContact (EntityID INT NOT NULL, RowID INT NOT NULL, EmailAddress TEXT COLLATE NOCASE,
PRIMARY KEY (EntityID, RowID));
CREATE TABLE IF NOT EXISTS ext.ProductInstance (EntityID INT NOT NULL, RowID INT NOT NULL, InstanceID TEXT COLLATE NOCASE,
LicensesUpdated DATETIME, EnvironmentCount INT, EnvironmentMax INT, PRIMARY KEY (EntityID, RowID));
CREATE TABLE IF NOT EXISTS ext.ProductLicense (EntityID INT NOT NULL, RowID INT NOT NULL, IssuedDate DATETIME,
ExpirationDate DATETIME, Contact INT, LicenseType INT, JobsModule BIT, LicenseCountFull TEXT, LicenseCountRead TEXT,
NoOfTemplates TEXT, NoOfTranslations TEXT, [Current] BIT NOT NULL DEFAULT 0, PRIMARY KEY (EntityID, RowID));
CREATE TABLE IF NOT EXISTS ext.Environment (EntityID INT NOT NULL, RowID INT NOT NULL, DatabaseName TEXT COLLATE NOCASE,
DatabaseServer INT, WebServer INT, LicensesConfirmed DATETIME, Released BIT NOT NULL DEFAULT 0, PRIMARY KEY (EntityID, RowID));
CREATE TABLE IF NOT EXISTS ext.Server (EntityID INT NOT NULL, RowID INT NOT NULL, Domain TEXT COLLATE NOCASE,
FQDN TEXT COLLATE NOCASE, Role INT, PRIMARY KEY (EntityID, RowID));
CREATE TABLE IF NOT EXISTS ext.Statistics (EntityID INT NOT NULL, RowID INT NOT NULL, PlatformVersion TEXT,
ApplicationName TEXT, ApplicationURL TEXT, ApplicationPath TEXT, RepositoryPath TEXT, WorkDirectory TEXT,
ServerHostCPU TEXT, ServerHostMemory BIGINT, ServerHostVersion TEXT, SQLServerVersion TEXT, FullUserCount INT,
ReadonlyUserCount INT, PRIMARY KEY (EntityID, RowID));
CREATE TABLE IF NOT EXISTS ext.LoginStatistics (EntityID INT NOT NULL, RowID INT NOT NULL, Name TEXT, Department TEXT,
LoginDate DATETIME, PRIMARY KEY (EntityID, RowID));
CREATE TABLE IF NOT EXISTS ext.PluginStatistics (EntityID INT NOT NULL, RowID INT NOT NULL, Name TEXT COLLATE NOCASE,
Version TEXT, PRIMARY KEY (EntityID, RowID));

WITH x (CustomID, EntityType, TableName, Multiple) AS (VALUES
('client', 'client', 'Client', 0), ('client-contact', 'client.contact', 'ClientContact', 0),
('product-instance', 'product.instance', 'ProductInstance', 0), ('license', 'product.license', 'ProductLicense', 0),
('environment', 'environment', 'Environment', 0), ('server', 'server', 'Server', 0),
('statistics', 'environment', 'Statistics', 0), ('login-statistics', 'environment', 'LoginStatistics', 1),
('plugin-statistics', 'environment', 'PluginStatistics', 1))
INSERT OR IGNORE INTO dbo.Extension (CustomID, EntityTypeID, TableName, Multiple)
SELECT x.CustomID, et.EntityTypeID, x.TableName, x.Multiple FROM x JOIN dbo.Entity_Type AS et ON et.CustomID = x.EntityType;

WITH x (EntityType, ColumnID) AS (VALUES ('server', 'role'), ('product.license', 'license-type'))
INSERT OR IGNORE INTO dbo.SelectionList (EntityTypeID, ColumnID)
SELECT et.EntityTypeID, x.ColumnID FROM x JOIN dbo.Entity_Type AS et ON et.CustomID = x.EntityType;

WITH x (EntityType, ColumnID, CustomID, Name) AS (VALUES
('server', 'role', 'web.server', 'Web Server'), ('server', 'role', 'file.server', 'File Server'),
('server', 'role', 'data.server', 'Database Server'),
('product.license', 'license-type', 'platform', 'Platform'), ('product.license', 'license-type', 'impex', 'Import/Export'))
INSERT OR IGNORE INTO dbo.SelectionListItem (SelectionListID, CustomID, Name)
SELECT sl.SelectionListID, x.CustomID, x.Name FROM x
JOIN dbo.Entity_Type AS et ON et.CustomID = x.EntityType
JOIN dbo.SelectionList AS sl ON sl.EntityTypeID = et.EntityTypeID AND sl.ColumnID = x.ColumnID;
