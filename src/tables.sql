CREATE TABLE AppUser (UserId int IDENTITY(1,1) PRIMARY KEY, UserName varchar(50) NOT NULL, Password varchar(200) NULL, FirstName varchar(50) NULL, LastName varchar(50) NULL, Email varchar(100) NULL, IsAdmin bit NOT NULL DEFAULT 0)
go
CREATE TABLE Role (RoleId int IDENTITY(1,1) PRIMARY KEY, RoleName varchar(50) NOT NULL)
go
CREATE TABLE UserRole (UserId int NOT NULL, RoleId int NOT NULL, PRIMARY KEY (UserId, RoleId), FOREIGN KEY (UserId) REFERENCES AppUser (UserId) ON DELETE CASCADE, FOREIGN KEY (RoleId) REFERENCES Role (RoleId))
go
CREATE TABLE [Connection] (ConnectionId int IDENTITY(1,1) PRIMARY KEY, ConnectionName varchar(100) NULL, ConnectionString varchar(4000) NULL, ConnectionType int NULL, DbName varchar(20) NULL, SchemaName varchar(100) NULL)
go
CREATE TABLE ConnectionRolePermission (RoleId int NOT NULL, ConnectionId int NOT NULL, PRIMARY KEY (RoleId, ConnectionId))
go
CREATE TABLE ConnectionUserPermission (UserId int NOT NULL, ConnectionId int NOT NULL, PRIMARY KEY (UserId, ConnectionId))
go
CREATE TABLE LoginAttempt (LoginAttemptId int IDENTITY(1,1) PRIMARY KEY, Login varchar(50) NULL, LoginTime datetime NULL, IPAddress varchar(50) NULL, Success bit NOT NULL DEFAULT 0)
go
INSERT INTO AppUser (UserName, Password, FirstName, LastName, Email, IsAdmin) VALUES ('admin', 'TUGO6O9bIsahrRsgBkoHYw==', 'DbAdmin', 'Administrator', 'admin@localhost', 1)
go
