-- The POS system's own tables, created in a new database file by the SQL Server stand-in.
CREATE TABLE [Config] ([fldConfigKey] NVARCHAR(50) NOT NULL, [fldConfigValue] NVARCHAR(255) NOT NULL, [ConfigDescription] NVARCHAR(255) NULL);
CREATE TABLE [Sales] ([fldSaleID] BIGINT NOT NULL PRIMARY KEY, [fldSaleComplete] BIT NOT NULL DEFAULT 0);
