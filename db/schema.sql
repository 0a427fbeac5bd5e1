-- ezWebReports application database: the tables the pages read and write, and their first rows.
-- Flags are CHAR(1); IDs made by GenerateGUID are 38 characters with their braces.

CREATE TABLE Users (
  UserID VARCHAR(50) NOT NULL PRIMARY KEY,
  Name VARCHAR(100) NOT NULL DEFAULT '',
  Password VARCHAR(255) CHARACTER SET latin1 NULL,
  Active CHAR(1) NOT NULL DEFAULT 'Y',
  AccessAllDataSources CHAR(1) NOT NULL DEFAULT 'N',
  SecurityLevel CHAR(1) NOT NULL DEFAULT 'U',
  LastLogonDate DATETIME NULL,
  PasswordChangeDate DATETIME NULL
);

CREATE TABLE UserDataSource (
  UserID VARCHAR(50) NOT NULL,
  DataSourceID VARCHAR(38) NOT NULL,
  PRIMARY KEY (UserID, DataSourceID)
);

CREATE TABLE DataProvider (
  DataProviderID INT NOT NULL PRIMARY KEY,
  DataProviderName VARCHAR(100) NOT NULL,
  DataProviderDescription VARCHAR(255) NOT NULL DEFAULT ''
);

CREATE TABLE DataSource (
  DataSourceID VARCHAR(38) NOT NULL PRIMARY KEY,
  DataSourceName VARCHAR(100) NOT NULL,
  DataProviderID INT NOT NULL,
  TableViewName VARCHAR(255) NOT NULL,
  ConnectionString TEXT NOT NULL,
  IsOnline CHAR(1) NOT NULL DEFAULT 'Y',
  LastRefreshedDate DATETIME NULL
);

CREATE TABLE DataSourceColumns (
  DataSourceID VARCHAR(38) NOT NULL,
  ColumnName VARCHAR(100) NOT NULL,
  Description VARCHAR(255) NOT NULL DEFAULT '',
  DataType CHAR(1) NOT NULL DEFAULT 'A',
  IsCurrency CHAR(1) NOT NULL DEFAULT 'N',
  Decimals INT NOT NULL DEFAULT 0,
  Width INT NOT NULL DEFAULT 75,
  Heading VARCHAR(255) NOT NULL DEFAULT '',
  HasLookupList CHAR(1) NOT NULL DEFAULT 'N',
  ExampleValue1 VARCHAR(255) NOT NULL DEFAULT '',
  ExampleValue2 VARCHAR(255) NOT NULL DEFAULT '',
  PRIMARY KEY (DataSourceID, ColumnName)
);

CREATE TABLE Filter (
  FilterID VARCHAR(38) NOT NULL PRIMARY KEY,
  UserID VARCHAR(50) NOT NULL,
  DataSourceID VARCHAR(38) NOT NULL,
  FilterName VARCHAR(100) NOT NULL,
  FilterType CHAR(1) NOT NULL DEFAULT 'U',
  WHEREClause TEXT NOT NULL DEFAULT '',
  FilterDescription TEXT NOT NULL DEFAULT '',
  FilterDescriptionTextOnly TEXT NOT NULL DEFAULT '',
  LastSavedDate DATETIME NULL
);

CREATE TABLE FilterDetail (
  FilterID VARCHAR(38) NOT NULL,
  FilterNumber INT NOT NULL,
  Conjunction VARCHAR(10) NOT NULL DEFAULT '',
  ColumnName VARCHAR(100) NOT NULL,
  Operator VARCHAR(50) NOT NULL,
  Parameters TEXT NOT NULL,
  PRIMARY KEY (FilterID, FilterNumber)
);

CREATE TABLE FilterOperators (
  Operator VARCHAR(50) NOT NULL PRIMARY KEY,
  `SQL` VARCHAR(100) NOT NULL
);

CREATE TABLE Report (
  ReportID VARCHAR(38) NOT NULL PRIMARY KEY,
  UserID VARCHAR(50) NOT NULL,
  DataSourceID VARCHAR(38) NOT NULL,
  ReportName VARCHAR(100) NOT NULL,
  ReportTitle VARCHAR(255) NOT NULL DEFAULT '',
  ReportSubTitle VARCHAR(255) NOT NULL DEFAULT '',
  DetailSummaryFlag CHAR(1) NOT NULL DEFAULT 'D',
  SELECTClause TEXT NOT NULL DEFAULT '',
  GROUPBYClause TEXT NOT NULL DEFAULT '',
  ORDERBYClause TEXT NOT NULL DEFAULT '',
  DrillDownToID VARCHAR(38) NOT NULL DEFAULT 'NA',
  LastSavedDate DATETIME NULL
);

CREATE TABLE ReportDetail (
  ReportID VARCHAR(38) NOT NULL,
  ColumnNumber INT NOT NULL,
  ColumnName VARCHAR(100) NOT NULL,
  OrderBy CHAR(1) NOT NULL DEFAULT 'N',
  GroupBy CHAR(1) NOT NULL DEFAULT 'N',
  Total CHAR(1) NOT NULL DEFAULT 'N',
  PRIMARY KEY (ReportID, ColumnNumber)
);

INSERT INTO DataProvider (DataProviderID, DataProviderName, DataProviderDescription) VALUES
  (1, 'dbProvider', 'MySQL / MariaDB (dbProvider)'),
  (2, 'System.Data.SqlClient', 'Microsoft SQL Server'),
  (3, 'System.Data.OleDb', 'OLE DB'),
  (4, 'Microsoft.Data.Odbc', 'ODBC'),
  (5, 'CoreLab.MySql', 'MySQL (CoreLab)'),
  (6, 'Oracle.DataAccess', 'Oracle'),
  (7, 'IBM.Data.DB2', 'IBM DB2');

INSERT INTO FilterOperators (Operator, `SQL`) VALUES
  ('Begins With', 'LIKE ''[1]%'''),
  ('Contains', 'LIKE ''%[1]%'''),
  ('Does Not Contain', 'NOT LIKE ''%[1]%'''),
  ('Does Not Equal', '<> [1]'),
  ('Equals', '= [1]'),
  ('Is Between', 'BETWEEN [1] AND [2]'),
  ('Is Greater Than', '> [1]'),
  ('Is Greater Than Or Equal To', '>= [1]'),
  ('Is Less Than', '< [1]'),
  ('Is Less Than Or Equal To', '<= [1]'),
  ('Is Not Between', 'NOT BETWEEN [1] AND [2]'),
  ('Is Not One Of', 'NOT IN ([List])'),
  ('Is One Of', 'IN ([List])');

-- The first administrator. Password: what EncryptData stores for the password 'admin'; no change
-- date yet, so the first logon asks for a new password.
INSERT INTO Users (UserID, Name, Password, Active, AccessAllDataSources, SecurityLevel, PasswordChangeDate) VALUES
  ('admin', 'Administrator', X'ED8598AF256C3996693B13270453D68BDA1CF2FDF324207A9A358AA681BCC13CE3B16DDABFE9B975FAA3FC6C3251A89D', 'Y', 'Y', 'A', NULL);
