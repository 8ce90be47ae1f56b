-- Entity types (LorroZa.Core.EntityType). AclID holds the type's ACL; IsSecurable gives each entity its own.
CREATE TABLE [dbo].[Entity_Type] (
	[EntityTypeID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[CustomID] NVARCHAR(128) NULL UNIQUE,
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[Icon] NVARCHAR(256) NULL,
	[AclID] INT NULL REFERENCES [dbo].[ACL] ([AclID]),
	[DocTypeID] INT NULL REFERENCES [dbo].[Document_Type] ([DocTypeID]),
	[CreateCanvasID] UNIQUEIDENTIFIER NULL REFERENCES [dbo].[Canvas_Document] ([DocumentID]),
	[PropertiesCanvasID] UNIQUEIDENTIFIER NULL REFERENCES [dbo].[Canvas_Document] ([DocumentID]),
	[RootFolderID] INT NULL,
	[ViewID] INT NULL,
	[IsBuiltIn] BIT NOT NULL DEFAULT 0,
	[IsExplorable] BIT NOT NULL DEFAULT 0,
	[IsRoot] BIT NOT NULL DEFAULT 0,
	[IsShortcut] BIT NOT NULL DEFAULT 0,
	[IsSecurable] BIT NOT NULL DEFAULT 0,
	[IsParentSecurityCopied] BIT NOT NULL DEFAULT 0,
	[CreatorAllowed] INT NOT NULL DEFAULT 0,
	[CreatorDenied] INT NOT NULL DEFAULT 0,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
