-- Rule scripts (LorroZa.Core.Rules.RuleScript): Content is the script as saved (UTF-8), ContentXML its text for
-- the reference queries. The built-in event scripts (IsBuiltIn) come from Data.sql, without content.
CREATE TABLE [dbo].[Rule_Script] (
	[ScriptID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[Name] NVARCHAR(256) NOT NULL UNIQUE,
	[Description] NVARCHAR(MAX) NULL,
	[Category] NVARCHAR(256) NULL,
	[IsBuiltIn] BIT NOT NULL DEFAULT 0,
	[IsHidden] BIT NOT NULL DEFAULT 0,
	[Sequence1] INT NOT NULL DEFAULT 0,
	[Sequence2] INT NOT NULL DEFAULT 0,
	[Tags] NVARCHAR(MAX) NULL,
	[Content] VARBINARY(MAX) NULL,
	[ContentXML] NVARCHAR(MAX) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
