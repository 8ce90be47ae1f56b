-- Binary content kept apart from its owner (LorroZa.Core.Resources.Blob), e.g. a plugin's file content.
CREATE TABLE [dbo].[Blob] (
	[BlobID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[Content] VARBINARY(MAX) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
