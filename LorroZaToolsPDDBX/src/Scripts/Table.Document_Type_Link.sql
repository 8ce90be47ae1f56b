-- The entity types linked to a document type (LorroZa.Core.Files.DocumentTypeLink).
CREATE TABLE [dbo].[Document_Type_Link] (
	[LinkID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[DocTypeID] INT NOT NULL REFERENCES [dbo].[Document_Type] ([DocTypeID]) ON DELETE CASCADE,
	[EntityTypeID] INT NOT NULL REFERENCES [dbo].[Entity_Type] ([EntityTypeID]) ON DELETE CASCADE,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL,
	UNIQUE ([DocTypeID], [EntityTypeID])
)
GO
