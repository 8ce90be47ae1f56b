-- The plugin files kept for an entity; they go with the entity (LorroZa.Core.Plugins.EntityFile.Purge).
CREATE TABLE [dbo].[Entity_File] (
	[EntityID] INT NOT NULL REFERENCES [dbo].[Entity] ([EntityID]) ON DELETE CASCADE,
	[FileID] UNIQUEIDENTIFIER NOT NULL REFERENCES [dbo].[Plugin_File] ([FileID]) ON DELETE CASCADE,
	PRIMARY KEY ([EntityID], [FileID])
)
GO
