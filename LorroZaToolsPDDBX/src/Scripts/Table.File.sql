-- Files (LorroZa.Core.Files.File): the entity's row in Entity, with its type (Extension), size, document type,
-- folder and where its content is stored (ContainerID, RepositoryName).
CREATE TABLE [dbo].[File] (
	[EntityID] INT NOT NULL PRIMARY KEY REFERENCES [dbo].[Entity] ([EntityID]) ON DELETE CASCADE,
	[Extension] NVARCHAR(21) NOT NULL REFERENCES [dbo].[File_Type] ([Extension]),
	[FileSize] BIGINT NOT NULL DEFAULT 0,
	[DocTypeID] INT NULL REFERENCES [dbo].[Document_Type] ([DocTypeID]),
	[FolderID] INT NULL REFERENCES [dbo].[Explorer_Folder] ([FolderID]),
	[ContainerID] INT NULL REFERENCES [dbo].[File_Container] ([ContainerID]),
	[RepositoryName] NVARCHAR(256) NULL
)
GO
