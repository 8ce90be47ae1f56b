-- The database objects that PDDBX installed, with their version and history (LorroZa.Core.Objects.ObjectInfo).
CREATE TABLE [dbo].[Object] (
	[Id] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[Type] NVARCHAR(20) NOT NULL,
	[Name] NVARCHAR(128) NOT NULL UNIQUE,
	[Version] INT NOT NULL,
	[History] VARBINARY(MAX) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
