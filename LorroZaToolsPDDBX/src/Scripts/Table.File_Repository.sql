-- Where files are stored (LorroZa.Core.Files.FileRepository): RootPath holds a folder a container each.
CREATE TABLE [dbo].[File_Repository] (
	[RepositoryID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[FilesPerContainer] INT NOT NULL DEFAULT 5000,
	[RecoveryAge] INT NOT NULL DEFAULT 3,
	[RootPath] NVARCHAR(1024) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
