-- The colour themes of the pages (LorroZa.Core.Themes.Theme); ColorValues and BackupValues hold "id:value;" pairs,
-- the built-in themes (InstallThemes.sql) a CustomID. One theme is the default (Theme.SetState).
CREATE TABLE [dbo].[Theme] (
	[ThemeID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[CustomID] NVARCHAR(128) NULL,
	[Name] NVARCHAR(256) NOT NULL UNIQUE,
	[Description] NVARCHAR(MAX) NULL,
	[EditorTheme] NVARCHAR(128) NULL,
	[IsBuiltIn] BIT NOT NULL DEFAULT 0,
	[IsDefault] BIT NOT NULL DEFAULT 0,
	[IsEnabled] BIT NOT NULL DEFAULT 1,
	[IsDark] BIT NOT NULL DEFAULT 0,
	[IsExtended] BIT NOT NULL DEFAULT 0,
	[ColorValues] NVARCHAR(MAX) NULL,
	[BackupValues] NVARCHAR(MAX) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
