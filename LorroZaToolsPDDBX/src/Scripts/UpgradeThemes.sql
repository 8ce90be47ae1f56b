-- Run by an upgrade after the tables and views: the built-in themes (as InstallThemes.sql), where they are missing.
-- The built-in light theme, which the pages fall back to (Theme.LoadDefault, CurrentTheme): the default unless
-- another theme is. Its colours are the theme colours' own values (ThemeColors.xml) until a user sets others.
INSERT INTO [dbo].[Theme] ([ThemeID], [CustomID], [Name], [Description], [EditorTheme], [IsBuiltIn], [IsDefault], [IsEnabled], [IsDark], [IsExtended], [ColorValues], [BackupValues], [CreatedBy], [CreatedDate])
SELECT CAST('6F0C9D2E-3B7A-4C1E-9A55-2D8E4B1F7A10' AS UNIQUEIDENTIFIER), 'theme.default', 'Default', 'The built-in light theme', 'default', 1,
	CASE WHEN EXISTS (SELECT 1 FROM [dbo].[Theme] WHERE [IsDefault] = 1) THEN 0 ELSE 1 END, 1, 0, 0,
	'accent:var(--brand-2);primary:var(--brand-1);', 'accent:var(--brand-2);primary:var(--brand-1);', 'system', GETDATE()
WHERE NOT EXISTS (SELECT 1 FROM [dbo].[Theme] WHERE [CustomID] = 'theme.default')
GO
-- A built-in light theme seeded without colours takes the theme colours' own values too.
UPDATE [dbo].[Theme] SET [ColorValues] = 'accent:var(--brand-2);primary:var(--brand-1);', [BackupValues] = 'accent:var(--brand-2);primary:var(--brand-1);'
WHERE [CustomID] = 'theme.default' AND [ColorValues] IS NULL
GO
