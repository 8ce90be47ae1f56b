-- The web resources' library (LorroZa.Core.Resources.Resource): folders and files in a tree under ParentID (NULL is
-- the root), a file's content kept as a Blob and its type by extension.
CREATE TABLE [dbo].[Resource] (
	[ResourceID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[IsFolder] BIT NOT NULL DEFAULT 0,
	[IsStatic] BIT NOT NULL DEFAULT 0,
	[ParentID] UNIQUEIDENTIFIER NULL REFERENCES [dbo].[Resource] ([ResourceID]),
	[BlobID] UNIQUEIDENTIFIER NULL REFERENCES [dbo].[Blob] ([BlobID]),
	[FileType] NVARCHAR(21) NULL REFERENCES [dbo].[File_Type] ([Extension]),
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
