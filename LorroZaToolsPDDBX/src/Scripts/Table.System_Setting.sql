-- System settings (LorroZa.Core.Settings.SystemSetting): a value is CurrentValue, else DefaultValue. DisplayValue is the
-- value that the settings list and the data tags show: an encrypted setting's is masked.
CREATE TABLE [dbo].[System_Setting] (
	[SettingId] NVARCHAR(128) NOT NULL PRIMARY KEY,
	[Category] NVARCHAR(128) NULL,
	[Name] NVARCHAR(256) NULL,
	[Description] NVARCHAR(MAX) NULL,
	[DataType] INT NOT NULL DEFAULT 1,
	[DisplayValue] NVARCHAR(MAX) GENERATED ALWAYS AS (CASE WHEN [IsEncrypted] = 1 THEN N'********' ELSE ISNULL([CurrentValue], [DefaultValue]) END) STORED,
	[UiSettings] NVARCHAR(MAX) NULL,
	[CurrentValue] NVARCHAR(MAX) NULL,
	[DefaultValue] NVARCHAR(MAX) NULL,
	[IsAssignable] BIT NOT NULL DEFAULT 0,
	[IsCached] BIT NOT NULL DEFAULT 0,
	[IsEncrypted] BIT NOT NULL DEFAULT 0,
	[IsRestricted] BIT NOT NULL DEFAULT 0,
	[IsExported] BIT NOT NULL DEFAULT 0,
	[IsHidden] BIT NOT NULL DEFAULT 0,
	[IsMarkup] BIT NOT NULL DEFAULT 0,
	[IsXML] BIT NOT NULL DEFAULT 0,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
