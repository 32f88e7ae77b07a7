-- Stand-in for the central database: the schema that AUTS_DataService reads and writes, in its
-- plainest form. uts_manage is the public database, uts_customer the private one.
CREATE DATABASE IF NOT EXISTS uts_manage;
CREATE DATABASE IF NOT EXISTS uts_customer;

-- Tables registered for download: a new RevisionID brings a table down again; SyncType "all"
-- copies it whole, "new" the rows whose UpdateTime is later than the last sync.
CREATE TABLE IF NOT EXISTS uts_manage.SyncList (
  TableName VARCHAR(64) NOT NULL PRIMARY KEY,
  RevisionID VARCHAR(32) NOT NULL,
  SyncType VARCHAR(8) NOT NULL DEFAULT 'all'
);
CREATE TABLE IF NOT EXISTS uts_customer.SyncList LIKE uts_manage.SyncList;

-- One row per data service, written by the service it names.
CREATE TABLE IF NOT EXISTS uts_manage.DataServiceList (
  sIndex INT NOT NULL PRIMARY KEY,
  ver VARCHAR(32),
  cache INT,
  db_pc INT,
  neiborhood VARCHAR(255),
  errMsg TEXT
);
INSERT IGNORE INTO uts_manage.DataServiceList (sIndex) VALUES (1);

CREATE TABLE IF NOT EXISTS uts_customer.ProjectList (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ProjectName VARCHAR(64) NOT NULL,
  UpdateTime DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS uts_customer.StationList (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ProjectID INT NOT NULL,
  StationName VARCHAR(64) NOT NULL,
  UpdateTime DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP
);
INSERT IGNORE INTO uts_customer.SyncList VALUES ('ProjectList', '1', 'new'), ('StationList', '1', 'new');
