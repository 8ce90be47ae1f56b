-- Search groups (LorroZa.Core.Extensions.SearchGroup): the extension columns (Search_Group_Item) that global search
-- looks in for a document type (DocTypeID) or an entity type (EntTypeID).
CREATE TABLE [dbo].[Search_Group] (
	[GroupID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[Name] NVARCHAR(256) NOT NULL,
	[DocTypeID] INT NULL REFERENCES [dbo].[Document_Type] ([DocTypeID]),
	[EntTypeID] INT NULL REFERENCES [dbo].[Entity_Type] ([EntityTypeID]),
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
CREATE TABLE [dbo].[Search_Group_Item] (
	[ItemID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[GroupID] UNIQUEIDENTIFIER NOT NULL REFERENCES [dbo].[Search_Group] ([GroupID]),
	[ColumnID] INT NOT NULL REFERENCES [dbo].[Extension_Column] ([ColumnID]),
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
