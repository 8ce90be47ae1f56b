-- The explorer's folders and tabs of an entity type (LorroZa.Core.Explorer.ExplorerFolder), in their parent's
-- order (Sequence); FormID is the folder's form (table Form), which holds its canvas document, view and the document
-- type of a file folder.
CREATE TABLE [dbo].[Explorer_Folder] (
	[FolderID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[CustomID] NVARCHAR(128) NULL,
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[EntityTypeID] INT NULL REFERENCES [dbo].[Entity_Type] ([EntityTypeID]) ON DELETE CASCADE,
	[ParentID] INT NULL REFERENCES [dbo].[Explorer_Folder] ([FolderID]),
	[ExpressionID] UNIQUEIDENTIFIER NULL,
	[FormID] INT NULL,
	[Icon] NVARCHAR(256) NULL,
	[IsActive] BIT NOT NULL DEFAULT 1,
	[IsHidden] BIT NOT NULL DEFAULT 0,
	[IsTab] BIT NOT NULL DEFAULT 0,
	[Sequence] INT NULL DEFAULT 0,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
