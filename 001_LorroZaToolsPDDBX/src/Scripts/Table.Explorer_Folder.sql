-- The explorer's folders and tabs of an entity type (LorroZa.Core.Explorer.ExplorerFolder); a file folder keeps
-- the document type of the files put in it (DocTypeID).
CREATE TABLE [dbo].[Explorer_Folder] (
	[FolderID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[CustomID] NVARCHAR(128) NULL,
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[EntityTypeID] INT NULL REFERENCES [dbo].[Entity_Type] ([EntityTypeID]) ON DELETE CASCADE,
	[ParentID] INT NULL REFERENCES [dbo].[Explorer_Folder] ([FolderID]),
	[ExpressionID] UNIQUEIDENTIFIER NULL,
	[FormID] INT NULL,
	[CanvasID] UNIQUEIDENTIFIER NULL REFERENCES [dbo].[Canvas_Document] ([DocumentID]),
	[DocTypeID] INT NULL REFERENCES [dbo].[Document_Type] ([DocTypeID]),
	[Icon] NVARCHAR(256) NULL,
	[IsActive] BIT NOT NULL DEFAULT 1,
	[IsHidden] BIT NOT NULL DEFAULT 0,
	[IsTab] BIT NOT NULL DEFAULT 0,
	[Sequence] INT NOT NULL DEFAULT 0,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
