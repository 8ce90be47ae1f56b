-- Access control lists of entity types and entities (LorroZa.Core.Security.ACL), Type 0 entity, 1 entity type.
CREATE TABLE [dbo].[ACL] (
	[AclID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Type] INT NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
