-- The plugins the server has seen (LorroZa.Core.Plugins.PluginData), one a CustomID; IsRegistered marks those
-- registered at the last start, Settings the plugin's own settings as UTF-8 text.
CREATE TABLE [dbo].[Plugin_Data] (
	[PluginID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[CustomID] VARCHAR(256) NOT NULL UNIQUE,
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[Icon] NVARCHAR(256) NULL,
	[IsEnabled] BIT NOT NULL DEFAULT 0,
	[IsRegistered] BIT NOT NULL DEFAULT 0,
	[Version] VARCHAR(50) NULL,
	[Settings] VARBINARY(MAX) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
