-- Data extensions (LorroZa.Core.Extensions.Extension): each one owns a table of its own in the schema ext (its
-- TableName, else Extension_<ExtensionID>), an audit table of the same name in log_ext and a view [ext].[<name>$]
-- (ExtensionSQL; the procedure UpdateExtensionView). IsList: many rows per entity; NextIndex: the next
-- column's index (Col_<n>).
CREATE TABLE [dbo].[Extension] (
	[ExtensionID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[CustomID] NVARCHAR(128) NULL UNIQUE,
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[TableName] NVARCHAR(128) NULL,
	[IsList] BIT NOT NULL DEFAULT 0,
	[NextIndex] INT NOT NULL DEFAULT 0,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
CREATE SCHEMA [ext]
GO
CREATE SCHEMA [log_ext]
GO
