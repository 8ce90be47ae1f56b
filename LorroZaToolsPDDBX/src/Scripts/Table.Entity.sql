-- Entities (LorroZa.Core.EntityBase: GenericEntity, and LorroZa.Core.Files.File with its row in File). Status is
-- LorroZa.Core.EntityStatus; Tags the entity's tags as |a|b| (TagSet), kept one a row in Entity_Tag; AclID the
-- entity's own ACL when its type is securable. The rows say who created and changed them in the Row* columns,
-- which the rules' queries read.
CREATE TABLE [dbo].[Entity] (
	[EntityID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[EntityTypeID] INT NOT NULL REFERENCES [dbo].[Entity_Type] ([EntityTypeID]),
	[ParentID] INT NULL REFERENCES [dbo].[Entity] ([EntityID]),
	[Name] NVARCHAR(256) NULL,
	[Description] NVARCHAR(MAX) NULL,
	[Status] INT NOT NULL DEFAULT 1,
	[Icon] NVARCHAR(256) NULL,
	[Tags] NVARCHAR(MAX) NULL,
	[AclID] INT NULL REFERENCES [dbo].[ACL] ([AclID]),
	[RowCreatedBy] NVARCHAR(256) NULL,
	[RowCreatedDate] DATETIME NULL,
	[RowChangedBy] NVARCHAR(256) NULL,
	[RowChangedDate] DATETIME NULL
)
GO
CREATE INDEX [IX_Entity_ParentID] ON [dbo].[Entity] ([ParentID])
GO
