-- Schema of the master SecManDb (.ujx), as SQLite reads it through the ADODB stand-in:
--   sqlite3 SecManDb.ujx < SecManDb.sql
-- Text compares without regard to case, as in Jet; INT columns read back as Jet's Long, BIT
-- as Yes/No. The saved queries qSMPropertyDefs and qSMUserPropertyDefs are views.
CREATE TABLE Configuration (DbSequenceNumber INT, DeployedRevision INT, LastTimeAccessed TEXT COLLATE NOCASE);
CREATE TABLE DBConfig (ConfigItemName TEXT COLLATE NOCASE, ConfigData TEXT COLLATE NOCASE);
CREATE TABLE Computers (Computer TEXT COLLATE NOCASE PRIMARY KEY);
CREATE TABLE PropertyValueTypes (ValueType TEXT COLLATE NOCASE PRIMARY KEY);
CREATE TABLE PropertyDefs (Id INTEGER PRIMARY KEY, Type TEXT COLLATE NOCASE, SubType TEXT COLLATE NOCASE, Name TEXT COLLATE NOCASE, ValueType TEXT COLLATE NOCASE, DefaultValue TEXT COLLATE NOCASE);
CREATE TABLE Regulations (Id INTEGER PRIMARY KEY, Regulation TEXT COLLATE NOCASE);
CREATE TABLE RegulationPropertyDefs (RegulationId INT, PropertyDefId INT, Value TEXT COLLATE NOCASE);
CREATE TABLE SecurityItemTypes (SecurityItemType TEXT COLLATE NOCASE PRIMARY KEY);
CREATE TABLE SecurityItems (Id INTEGER PRIMARY KEY, SecurityItemType TEXT COLLATE NOCASE, SecurityItem TEXT COLLATE NOCASE, Address TEXT COLLATE NOCASE, Enabled BIT, ConfigurationRevision INT, OperationalRevision INT, DeployedRevision INT);
CREATE TABLE SecurityZones (Id INTEGER PRIMARY KEY, SecurityZone TEXT COLLATE NOCASE, DeploymentComputer TEXT COLLATE NOCASE);
CREATE TABLE SecurityZoneSecurityItemMap (SecurityZoneId INT, SecurityItemId INT);
CREATE TABLE SecurityZoneProperties (Id INTEGER PRIMARY KEY, SecurityZoneId INT, PropertyDefId INT, Value TEXT COLLATE NOCASE);
CREATE TABLE ActiveDirectoryServers (Id INTEGER PRIMARY KEY, DomainName TEXT COLLATE NOCASE, UserId TEXT COLLATE NOCASE, UserPassword TEXT);
CREATE TABLE ActiveDirectoryUserGroups (Id INTEGER PRIMARY KEY, ActiveDirectoryServerId INT, UserGroup TEXT COLLATE NOCASE);
CREATE TABLE UserGroups (Id INTEGER PRIMARY KEY, UserGroup TEXT COLLATE NOCASE, ActiveDirectoryUserGroupId INT);
CREATE TABLE SecurityZoneUserGroupMap (UserGroupSecurityZoneMapId INTEGER PRIMARY KEY, SecurityZoneId INT, UserGroupId INT);
CREATE TABLE UserGroupProperties (Id INTEGER PRIMARY KEY, UserGroupId INT, PropertyDefId INT, Value TEXT COLLATE NOCASE);
CREATE TABLE UserGroupPropertiesMultiValues (UserGroupPropertiesId INT, Value TEXT COLLATE NOCASE);
CREATE TABLE UserIds (Id INTEGER PRIMARY KEY, UserId TEXT COLLATE NOCASE);
CREATE TABLE UserGroupUserIdMap (UserGroupId INT, UserIdId INT);
CREATE TABLE UserProperties (Id INTEGER PRIMARY KEY, UserIdId INT, PropertyDefId INT, Value TEXT COLLATE NOCASE, UpdateTime INT);
CREATE TABLE UserGlobalProperties (Id INTEGER PRIMARY KEY, PropertyDefId INT, Value TEXT COLLATE NOCASE);
CREATE TABLE UserPasswordHistory (UserIdId INT, Password TEXT, PasswordCreationDate INT);
CREATE TABLE DeployedUserProperties (SecurityItemId INT, UserIdId INT, PropertyDefId INT, Value TEXT COLLATE NOCASE);
CREATE TABLE LockSingleUser (Lock INT);
CREATE TABLE LockExclusive (Lock INT);
CREATE VIEW qSMPropertyDefs AS SELECT * FROM PropertyDefs;
CREATE VIEW qSMUserPropertyDefs AS SELECT * FROM PropertyDefs WHERE Type = 'USER' AND SubType = 'NULL';

INSERT INTO Configuration VALUES (1, 0, '');
INSERT INTO DBConfig VALUES ('DBVersion', '1.10.1');
INSERT INTO LockSingleUser VALUES (0);
INSERT INTO LockExclusive VALUES (0);
INSERT INTO PropertyValueTypes VALUES ('Boolean'), ('Integer'), ('String');
INSERT INTO PropertyDefs (Type, SubType, Name, ValueType, DefaultValue) VALUES
 ('USER', 'NULL', 'User Id', 'String', ''), ('USER', 'NULL', 'Password', 'String', ''),
 ('USER', 'NULL', 'Change password', 'Boolean', 'True'), ('USER', 'NULL', 'Password expiry', 'Integer', '0'),
 ('USER', 'NULL', 'Remote User Id', 'String', ''), ('USER', 'NULL', 'Remote password', 'String', ''),
 ('USER', 'NULL', 'FullName', 'String', ''), ('USER', 'NULL', 'System', 'Boolean', 'False'),
 ('USER', 'NULL', 'Retired', 'Boolean', 'False'), ('USER', 'NULL', 'Enabled', 'Boolean', 'True'),
 ('USER', 'NULL', 'Locked out', 'Boolean', 'False'), ('USER', 'NULL', 'Reason', 'String', ''),
 ('USER', 'NULL', 'Login attempts', 'Integer', '0'), ('USER', 'NULL', 'Domain', 'String', ''),
 ('USERGLOBAL', 'NULL', 'Keep retired User Ids', 'Boolean', 'False'), ('USERGLOBAL', 'NULL', 'Max login attempts', 'Integer', '3'),
 ('USERGLOBAL', 'NULL', 'Password reuse period', 'Integer', '0'),
 ('SECMAN', 'NULL', 'Audit trail', 'Boolean', 'False'), ('SECMAN', 'NULL', 'Signing', 'Boolean', 'False'),
 ('SECMAN', 'NULL', 'Authorisation', 'Boolean', 'False'), ('SECMAN', 'NULL', 'Recovery user', 'Boolean', 'False');
INSERT INTO UserGlobalProperties (PropertyDefId, Value) SELECT Id, DefaultValue FROM PropertyDefs WHERE Type = 'USERGLOBAL';
