-- Before a user is renamed (User.Rename): the old name becomes the new one wherever rows record who created or
-- changed them.
CREATE FUNCTION [dbo].[RenameIdentity](oldname NVARCHAR(256), newname NVARCHAR(256)) RETURNS void LANGUAGE plpgsql AS $$
DECLARE
	t record;
BEGIN
	FOR t IN SELECT c.table_name, c.column_name FROM information_schema.columns c
		JOIN information_schema.tables tb ON tb.table_schema = c.table_schema AND tb.table_name = c.table_name
		WHERE c.table_schema = 'public' AND tb.table_type = 'BASE TABLE' AND c.column_name IN ('createdby', 'changedby')
	LOOP
		EXECUTE format('UPDATE %I SET %I = $1 WHERE lower(%I) = lower($2)', t.table_name, t.column_name, t.column_name)
			USING newname, oldname;
	END LOOP;
END
$$
GO
