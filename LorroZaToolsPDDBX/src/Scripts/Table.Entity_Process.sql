-- The process stage and status of an entity (LorroZa.Core.EntityProcess), one row an entity.
CREATE TABLE [dbo].[Entity_Process] (
	[EntityProcessID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[EntityID] INT NOT NULL REFERENCES [dbo].[Entity] ([EntityID]),
	[StageID] INT NOT NULL REFERENCES [dbo].[Process_Node] ([NodeID]),
	[StatusID] INT NOT NULL REFERENCES [dbo].[Process_Status] ([StatusID]),
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
CREATE INDEX [IX_Entity_Process_EntityID] ON [dbo].[Entity_Process] ([EntityID])
GO
