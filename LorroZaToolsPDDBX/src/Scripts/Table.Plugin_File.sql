-- The files a plugin keeps (LorroZa.Core.Plugins.PluginFile), by type, optional sub-type and name; the content
-- is a Blob, the metadata UTF-8 text.
CREATE TABLE [dbo].[Plugin_File] (
	[FileID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[PluginID] UNIQUEIDENTIFIER NOT NULL REFERENCES [dbo].[Plugin_Data] ([PluginID]) ON DELETE CASCADE,
	[FileType] NVARCHAR(256) NOT NULL,
	[SubType] NVARCHAR(256) NULL,
	[FileName] NVARCHAR(256) NULL,
	[BlobID] UNIQUEIDENTIFIER NULL REFERENCES [dbo].[Blob] ([BlobID]),
	[Metadata] VARBINARY(MAX) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
