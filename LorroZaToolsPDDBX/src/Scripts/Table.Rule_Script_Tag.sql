-- The tags of rule scripts (LorroZa.Core.Rules.RuleScriptTag); Color is the tag's display color.
CREATE TABLE [dbo].[Rule_Script_Tag] (
	[TagID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[Name] NVARCHAR(128) NOT NULL UNIQUE,
	[Description] NVARCHAR(MAX) NULL,
	[Color] NVARCHAR(32) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
