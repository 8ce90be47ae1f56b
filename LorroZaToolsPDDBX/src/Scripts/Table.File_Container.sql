-- The folders of a file repository (LorroZa.Core.Files.FileContainer), named RepositoryName under its root.
CREATE TABLE [dbo].[File_Container] (
	[ContainerID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[RepositoryID] INT NOT NULL REFERENCES [dbo].[File_Repository] ([RepositoryID]),
	[RepositoryName] NVARCHAR(256) NOT NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
