-- DisplayValue, a plain column before, becomes the shown value (Table.System_Setting.sql): the list's and the data tags'.
ALTER TABLE [dbo].[System_Setting] DROP COLUMN [DisplayValue]
GO
ALTER TABLE [dbo].[System_Setting] ADD [DisplayValue] NVARCHAR(MAX) GENERATED ALWAYS AS (CASE WHEN [IsEncrypted] = 1 THEN N'********' ELSE ISNULL([CurrentValue], [DefaultValue]) END) STORED
GO
