-- Stand-in for the tables a PCS database's own application creates before the service upgrades it.
-- A text column without a length stands for nvarchar(max), which the sqlite3 CLI cannot parse.
CREATE TABLE [Config] ([fldConfigKey] nvarchar(100) NOT NULL, [fldConfigValue] nvarchar NULL, CONSTRAINT [PK_Config] PRIMARY KEY ([fldConfigKey]));
CREATE TABLE [Operator] ([fldOperatorCode] nvarchar(20) NOT NULL, [fldOperatorName] nvarchar(100) NULL, CONSTRAINT [PK_Operator] PRIMARY KEY ([fldOperatorCode]));
CREATE TABLE [Access] ([fldAccessID] int NOT NULL, [fldAccessDescription] nvarchar(100) NULL, CONSTRAINT [PK_Access] PRIMARY KEY ([fldAccessID]));
CREATE TABLE [OperatorAccess] ([fldOperatorCode] nvarchar(20) NOT NULL, [fldAccessID] int NOT NULL, CONSTRAINT [PK_OperatorAccess] PRIMARY KEY ([fldOperatorCode], [fldAccessID]));
