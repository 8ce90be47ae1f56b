-- The data loader's runs (LorroZa.Core.DataLoader.DataLoaderJob): the workbook loaded and the workbook returned
-- with its errors marked, both kept as Blobs. JobStatus is LorroZa.Core.DataLoader.DataLoaderStatus.
CREATE TABLE [dbo].[Data_Loader_Job] (
	[JobID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[CreatedBy] NVARCHAR(256) NULL,
	[DateCreated] DATETIME NOT NULL,
	[DateCompleted] DATETIME NULL,
	[IsValidateOnly] BIT NOT NULL DEFAULT 0,
	[JobStatus] INT NOT NULL DEFAULT 0,
	[SourceName] NVARCHAR(256) NULL,
	[SourceID] UNIQUEIDENTIFIER NULL REFERENCES [dbo].[Blob] ([BlobID]),
	[OutputID] UNIQUEIDENTIFIER NULL REFERENCES [dbo].[Blob] ([BlobID])
)
GO
