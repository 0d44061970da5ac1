CREATE TABLE IF NOT EXISTS Organizations (ID TEXT PRIMARY KEY, Name TEXT NOT NULL DEFAULT '', XML TEXT NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS MessageStore (RecordNo INTEGER PRIMARY KEY AUTOINCREMENT, Guid TEXT, UID TEXT, Source TEXT,
  OrganizationID TEXT, AccountID TEXT, FolderID TEXT, TriggerID TEXT, Subject TEXT, FromAddress TEXT, ToAddress TEXT,
  Importance INTEGER, Sensitivity INTEGER, MessageDate DATETIME, ProcessedDate DATETIME, MessageFlags INTEGER,
  MessageSize INTEGER, TriggerMatch BIT, TriggerSuccess BIT, TriggerError TEXT NOT NULL DEFAULT '', Attachments INTEGER,
  Keywords TEXT, MessageDigest TEXT, HasFullBody BIT, Headers TEXT, Body TEXT);
CREATE TABLE IF NOT EXISTS SentItems (RecordNo INTEGER PRIMARY KEY AUTOINCREMENT, OrganizationID TEXT, AccountID TEXT,
  FolderID TEXT, TriggerID TEXT, Subject TEXT, FromAddress TEXT, ToAddress TEXT, Importance INTEGER, Sensitivity INTEGER,
  MessageDate DATETIME, ProcessedDate DATETIME, MessageFlags INTEGER, TriggerMatch BIT, TriggerSuccess BIT,
  TriggerError TEXT NOT NULL DEFAULT '', Attachments INTEGER, DateSent DATETIME, Keywords TEXT, MessageDigest TEXT, Mine TEXT);
CREATE TABLE IF NOT EXISTS MessageLog (RecordNo INTEGER PRIMARY KEY AUTOINCREMENT, RecordNoMessage INTEGER, UIDMessage TEXT,
  OrganizationID TEXT, AccountID TEXT, TriggerID TEXT, Source TEXT, NodeType INTEGER, NodeName TEXT, DateStamp DATETIME,
  Error BIT, Line TEXT);
CREATE TABLE IF NOT EXISTS Folders (FolderID TEXT PRIMARY KEY, FolderName TEXT, Parent TEXT NOT NULL DEFAULT '',
  AccountID TEXT NOT NULL DEFAULT '', UserID TEXT NOT NULL DEFAULT '', Email TEXT, OrganizationID TEXT, OrderBy INTEGER);
CREATE TABLE IF NOT EXISTS PendingClientUpdates (RecordNo INTEGER PRIMARY KEY AUTOINCREMENT, OrganizationID TEXT,
  Status INTEGER, ForComputerName TEXT, DateClientRequested DATETIME, XML TEXT);
CREATE TABLE IF NOT EXISTS OutBox (RecordNo INTEGER PRIMARY KEY AUTOINCREMENT, AccountID TEXT, Status INTEGER,
  ScheduledDate DATETIME, Mime TEXT);
-- First data: the organisation of MetaData.sql.
INSERT INTO Organizations (ID, Name, XML) VALUES ('1', 'Default', '<Organization><ID>1</ID><Name>Default</Name><EmailAddress>admin@example.com</EmailAddress><CreatedOn>2026-01-01 00:00:00</CreatedOn><MaxClients>10</MaxClients><Enabled>-1</Enabled></Organization>');
