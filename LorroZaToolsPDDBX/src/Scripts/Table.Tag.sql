-- The tags that process decisions add and remove and that expressions test (LorroZa.Core.Tags.Tag).
CREATE TABLE [dbo].[Tag] (
	[TagID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[Name] NVARCHAR(128) NOT NULL UNIQUE,
	[Description] NVARCHAR(MAX) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
