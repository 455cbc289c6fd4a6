-- Stand-in for the table an SMS database's own application creates before the service upgrades it.
-- A text column without a length stands for nvarchar(max), which the sqlite3 CLI cannot parse.
CREATE TABLE [Config] ([fldConfigKey] nvarchar(100) NOT NULL, [fldConfigValue] nvarchar NULL, CONSTRAINT [PK_Config] PRIMARY KEY ([fldConfigKey]));
