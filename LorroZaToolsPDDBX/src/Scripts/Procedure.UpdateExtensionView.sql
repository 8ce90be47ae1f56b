-- After an extension's table or columns change (ExtensionSQL.UpdateView): its view [ext].[<table>$] (Extension.
-- GetViewName) is made again over the table's rows as they are now.
CREATE FUNCTION [dbo].[UpdateExtensionView](extid INT) RETURNS void LANGUAGE plpgsql AS $$
DECLARE
	tbl text;
BEGIN
	SELECT lower(coalesce(nullif(btrim(tablename), ''), 'Extension_' || extensionid)) INTO tbl FROM extension WHERE extensionid = extid;
	IF tbl IS NULL THEN RETURN; END IF;
	EXECUTE format('DROP VIEW IF EXISTS ext.%I', tbl || '$');
	EXECUTE format('CREATE VIEW ext.%I AS SELECT * FROM ext.%I', tbl || '$', tbl);
END
$$
GO
