-- One theme as ThemeExporter exports it and ImportThemeTask reads it back: its description, editor theme, dark and
-- extended flags and colours ("id:value;" pairs); NULL for an unknown theme. The exporter stamps the version.
CREATE FUNCTION [dbo].[GetTheme](themeid UNIQUEIDENTIFIER) RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name "Theme", xmlattributes(t.name AS "name"),
		xmlelement(name "Description", t.description), xmlelement(name "EditorTheme", t.editortheme),
		xmlelement(name "IsDark", t.isdark), xmlelement(name "IsExtended", t.isextended),
		xmlelement(name "Colors", t.colorvalues))::text
	FROM theme t WHERE t.themeid = $1
$$
GO
