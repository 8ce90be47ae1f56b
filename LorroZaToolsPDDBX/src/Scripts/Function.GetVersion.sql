-- The database version (the setting database.version), which PDDBX reads before an upgrade.
CREATE FUNCTION [dbo].[GetVersion]() RETURNS NVARCHAR(128) LANGUAGE sql STABLE AS $$
	SELECT COALESCE(currentvalue, defaultvalue) FROM system_setting WHERE settingid = 'database.version'
$$
GO
