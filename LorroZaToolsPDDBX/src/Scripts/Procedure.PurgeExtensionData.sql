-- Before an entity is deleted (ExtensionDAO.PurgeData): its rows in every extension's table go; with audit on, each
-- one is first written to the extension's audit table as deleted (AuditEvent 3) by changedby.
CREATE FUNCTION [dbo].[PurgeExtensionData](entid INT, changedby NVARCHAR(256), audit BOOLEAN) RETURNS void LANGUAGE plpgsql AS $$
DECLARE
	tbl text;
	cols text;
BEGIN
	FOR tbl IN SELECT lower(coalesce(nullif(btrim(tablename), ''), 'Extension_' || extensionid)) FROM extension LOOP
		IF audit THEN
			SELECT coalesce(string_agg(', ' || quote_ident(column_name), '' ORDER BY ordinal_position), '') INTO cols
			FROM information_schema.columns WHERE table_schema = 'ext' AND table_name = tbl
				AND column_name NOT IN ('rowid', 'entityid', 'rowcreatedby', 'rowcreateddate', 'rowchangedby', 'rowchangeddate');
			EXECUTE format('INSERT INTO log_ext.%I (auditevent, auditdate, rowid, entityid, rowcreatedby, rowcreateddate, rowchangedby, rowchangeddate%s) '
				'SELECT 3, localtimestamp, rowid, entityid, rowcreatedby, rowcreateddate, $1, localtimestamp%s FROM ext.%I WHERE entityid = $2',
				tbl, cols, cols, tbl) USING changedby, entid;
		END IF;
		EXECUTE format('DELETE FROM ext.%I WHERE entityid = $1', tbl) USING entid;
	END LOOP;
END
$$
GO
