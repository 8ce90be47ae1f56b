-- Before an entity is purged from the recycle bin (PurgeTask): the references that other rows hold to it and to
-- its descendants, which go with it, through a foreign key to Entity (the entity columns of the extensions'
-- tables) are cleared, the row marked as changed by changedBy, and audited (AuditEvent 2, update) in the table
-- of the same name in log_<schema> when audit is set. With recycleBinOnly, only the references held by rows of
-- entities that go too or that are in the recycle bin (Status 4); the others then keep the entity from being
-- deleted. The entity's own rows (extension data, events, files, process, ACL) go with its delete.
CREATE FUNCTION [dbo].[RemoveEntityReferences](entId INT, changedBy NVARCHAR(256), recycleBinOnly BIT, audit BIT) RETURNS void LANGUAGE plpgsql AS $$
DECLARE
	ids int[];
	r record;
	cond text;
	upd text;
	logt regclass;
	cols text;
BEGIN
	ids := array(SELECT entId UNION ALL SELECT d.entityid FROM getdescendantids(entId) AS d);
	FOR r IN
		SELECT c.conrelid AS tbl, n.nspname, t.relname, a.attname AS col,
			EXISTS (SELECT 1 FROM pg_attribute o WHERE o.attrelid = c.conrelid AND o.attname = 'entityid' AND NOT o.attisdropped) AS owned,
			EXISTS (SELECT 1 FROM pg_attribute o WHERE o.attrelid = c.conrelid AND o.attname = 'rowchangedby' AND NOT o.attisdropped) AS stamped
		FROM pg_constraint c
		JOIN pg_class t ON t.oid = c.conrelid
		JOIN pg_namespace n ON n.oid = t.relnamespace
		JOIN pg_attribute a ON a.attrelid = c.conrelid AND a.attnum = c.conkey[1]
		WHERE c.contype = 'f' AND c.confrelid = 'entity'::regclass AND array_length(c.conkey, 1) = 1
			AND c.conrelid <> 'entity'::regclass AND a.attname <> 'entityid'
	LOOP
		cond := format('x.%I = ANY($1)', r.col);
		IF recycleBinOnly THEN
			IF NOT r.owned THEN CONTINUE; END IF;
			cond := cond || ' AND (x.entityid = ANY($1) OR EXISTS (SELECT 1 FROM entity AS o WHERE o.entityid = x.entityid AND o.status = 4))';
		END IF;
		upd := format('UPDATE %s AS x SET %I = NULL', r.tbl::regclass, r.col);
		IF r.stamped THEN
			upd := upd || ', rowchangedby = $2, rowchangeddate = now()';
		END IF;
		upd := upd || ' WHERE ' || cond;
		logt := NULL;
		IF audit THEN
			logt := to_regclass(format('%I.%I', 'log_' || r.nspname, r.relname));
		END IF;
		IF logt IS NULL THEN
			EXECUTE upd USING ids, changedBy;
		ELSE
			SELECT string_agg(quote_ident(a.attname), ', ' ORDER BY a.attnum) INTO cols
			FROM pg_attribute a WHERE a.attrelid = r.tbl AND a.attnum > 0 AND NOT a.attisdropped;
			EXECUTE format('WITH u AS (%s RETURNING x.*) INSERT INTO %s (auditdate, auditevent, %s) SELECT now(), 2, %s FROM u',
				upd, logt, cols, cols) USING ids, changedBy;
		END IF;
	END LOOP;
END
$$
GO
