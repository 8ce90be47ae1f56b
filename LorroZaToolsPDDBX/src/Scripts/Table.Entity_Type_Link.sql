-- The child types that an entity type may hold (LorroZa.Core.EntityTypeLink).
CREATE TABLE [dbo].[Entity_Type_Link] (
	[LinkID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[ParentTypeID] INT NOT NULL REFERENCES [dbo].[Entity_Type] ([EntityTypeID]) ON DELETE CASCADE,
	[ChildTypeID] INT NOT NULL REFERENCES [dbo].[Entity_Type] ([EntityTypeID]),
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL,
	UNIQUE ([ParentTypeID], [ChildTypeID])
)
GO
