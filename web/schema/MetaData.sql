CREATE TABLE IF NOT EXISTS Organizations (ID TEXT PRIMARY KEY, Name TEXT NOT NULL DEFAULT '', XML TEXT NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS Users (UserID TEXT PRIMARY KEY, UserName TEXT, OrganizationID TEXT, XML TEXT);
CREATE TABLE IF NOT EXISTS Accounts (AccountID TEXT PRIMARY KEY, OrganizationID TEXT, OrderBy INTEGER, XML TEXT);
CREATE TABLE IF NOT EXISTS Triggers (AccountID TEXT, OrderBy INTEGER, XML TEXT);
CREATE TABLE IF NOT EXISTS Folders (FolderID TEXT PRIMARY KEY, XML TEXT);
-- First data: the organisation, its administrator (admin / admin, stored as the base64 MD5 hash) and the sample
-- account with its trigger that the Email2DB server stand-in starts with (stubs/Email2DBServer/data/seed.xml); the
-- account without its Sample mark, which would hide it from the message store (messagestore.aspx.vb FillAccountsPanel).
INSERT INTO Organizations (ID, Name, XML) VALUES ('1', 'Default', '<Organization><ID>1</ID><Name>Default</Name><EmailAddress>admin@example.com</EmailAddress><CreatedOn>2026-01-01 00:00:00</CreatedOn><MaxClients>10</MaxClients><Enabled>-1</Enabled></Organization>');
INSERT INTO Users (UserID, UserName, OrganizationID, XML) VALUES ('1', 'admin', '1', '<User><ID>1</ID><UserName>admin</UserName><Password>ISMvKXpXpadDiUoOSoAfww==</Password><Fullname>Administrator</Fullname><Email>admin@example.com</Email><OrganizationID>1</OrganizationID><OrganizationAdmin>-1</OrganizationAdmin><Admin>-1</Admin></User>');
INSERT INTO Accounts (AccountID, OrganizationID, OrderBy, XML) VALUES ('A1', '1', 1, '<Account><AccountID>A1</AccountID><OrganizationID>1</OrganizationID><AccountAddress>orders@example.com</AccountAddress><CheckEveryMins>3</CheckEveryMins><CreatedDate>2026-01-01 00:00:00</CreatedDate><Details>Sample account</Details><Enabled>-1</Enabled><Name>Orders</Name><Schedule>03|YYYYYYY</Schedule></Account>');
INSERT INTO Triggers (AccountID, OrderBy, XML) VALUES ('A1', 1, '<Trigger><TriggerID>T1</TriggerID><TriggerDetails>Tells the team about a new order</TriggerDetails><TriggerEnabled>-1</TriggerEnabled><TriggerName>New order</TriggerName><SubjectLineLIKE>Order</SubjectLineLIKE><Trigger.Fields></Trigger.Fields><Trigger.Actions><Trigger.Action><Class>ExchangeIMSend</Class><ID>AC1</ID><Enabled>-1</Enabled><SendTo>team@example.com</SendTo><Message>New order: %Subject%</Message></Trigger.Action></Trigger.Actions></Trigger>');
