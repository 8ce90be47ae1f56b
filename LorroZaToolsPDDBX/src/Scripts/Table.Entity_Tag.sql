-- The tags of each entity, one a row, for the queries' tag operators (Query.cfg.xml: has tag); written by the
-- trigger Entity_Tags from Entity.Tags.
CREATE TABLE [dbo].[Entity_Tag] (
	[EntityID] INT NOT NULL REFERENCES [dbo].[Entity] ([EntityID]) ON DELETE CASCADE,
	[Tag] NVARCHAR(128) NOT NULL,
	PRIMARY KEY ([EntityID], [Tag])
)
GO
