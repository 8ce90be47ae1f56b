-- Part of the SQL Server stand-in (stubs/SqlServer): the few things SQL Server code takes for granted that
-- PostgreSQL lacks. The stand-in installs them into template1 and postgres when it starts, so every database
-- created through it has them.

-- bit columns are boolean here; SQL Server code writes and compares them as 1 and 0.
UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype;
CREATE OR REPLACE FUNCTION tds_bool_eq_int(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 = ($2 <> 0)';
CREATE OR REPLACE FUNCTION tds_bool_ne_int(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 <> ($2 <> 0)';
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '=' AND oprleft = 'boolean'::regtype AND oprright = 'integer'::regtype) THEN
    CREATE OPERATOR = (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tds_bool_eq_int);
    CREATE OPERATOR <> (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tds_bool_ne_int);
  END IF;
END $$;

-- master's list of databases, as the install tool asks for it. Names compare as in SQL Server, whatever their
-- case (citext; the stand-in puts sys on the search path).
CREATE SCHEMA IF NOT EXISTS sys;
CREATE EXTENSION IF NOT EXISTS citext SCHEMA sys;
DROP VIEW IF EXISTS sys.databases;
CREATE VIEW sys.databases AS SELECT datname::sys.citext AS name FROM pg_database;

-- T-SQL functions that the program's own SQL calls.
CREATE OR REPLACE FUNCTION serverproperty(name text) RETURNS text LANGUAGE sql STABLE
  AS $$ SELECT CASE lower(name) WHEN 'machinename' THEN 'localhost' WHEN 'servername' THEN 'localhost' END $$;
CREATE OR REPLACE FUNCTION datepart(part text, d timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS $$ SELECT date_part(part, d)::int $$;
CREATE OR REPLACE FUNCTION datediff(part text, a timestamp, b timestamp) RETURNS int LANGUAGE sql IMMUTABLE
  AS $$ SELECT CASE lower(part) WHEN 'day' THEN b::date - a::date
                               WHEN 'hour' THEN floor(extract(epoch FROM b - a) / 3600)::int END $$;

-- Strings joined with + as in SQL Server (NHibernate writes concat() so).
CREATE OR REPLACE FUNCTION tds_text_concat(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1 || $2';
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '+' AND oprleft = 'text'::regtype AND oprright = 'text'::regtype) THEN
    CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tds_text_concat);
  END IF;
END $$;

-- A byte of a bit mask (SUBSTRING(mask, i, 1) & m) tested as in SQL Server.
CREATE OR REPLACE FUNCTION tds_byte_and(bytea, integer) RETURNS integer LANGUAGE sql IMMUTABLE
  AS 'SELECT CASE WHEN length($1) = 0 THEN 0 ELSE get_byte($1, 0) & $2 END';
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '&' AND oprleft = 'bytea'::regtype) THEN
    CREATE OPERATOR & (LEFTARG = bytea, RIGHTARG = integer, FUNCTION = tds_byte_and);
  END IF;
END $$;

-- The install tool's questions about the catalogue and its rights (the stand-in's user may do everything).
CREATE OR REPLACE VIEW sys.objects AS
  SELECT c.oid::int AS object_id, c.relname::sys.citext AS name, CASE c.relkind WHEN 'v' THEN 'V' ELSE 'U' END AS type
  FROM pg_class c WHERE c.relnamespace = 'public'::regnamespace AND c.relkind IN ('r', 'v', 'p')
  UNION ALL
  SELECT p.oid::int, p.proname::sys.citext, CASE WHEN p.prorettype = 'void'::regtype THEN 'P' ELSE 'FN' END
  FROM pg_proc p WHERE p.pronamespace = 'public'::regnamespace;
-- A name in another schema than dbo (schema.name) is looked up as PostgreSQL names it.
CREATE OR REPLACE FUNCTION object_id(text) RETURNS int LANGUAGE sql STABLE
  AS $$ SELECT coalesce((SELECT o.object_id FROM sys.objects o WHERE o.name::text = regexp_replace(lower($1), '^\[?dbo\]?\.|[\[\]]', '', 'g') LIMIT 1),
    to_regclass(regexp_replace(lower($1), '[\[\]]', '', 'g'))::oid::int) $$;
-- The indexes (and the unique constraints' indexes) of the tables, by table and name.
CREATE OR REPLACE VIEW sys.indexes AS
  SELECT i.indrelid::int AS object_id, c.relname::sys.citext AS name FROM pg_index i JOIN pg_class c ON c.oid = i.indexrelid;
CREATE OR REPLACE VIEW sys.information_schema_tables AS
  SELECT CASE table_schema WHEN 'public' THEN 'dbo' ELSE table_schema END::sys.citext AS table_schema,
         table_name::sys.citext AS table_name, table_type::text AS table_type
  FROM information_schema.tables WHERE table_schema NOT IN ('pg_catalog', 'information_schema', 'sys');
CREATE OR REPLACE FUNCTION has_perms_by_name(text, text, text) RETURNS int LANGUAGE sql AS 'SELECT 1';
CREATE OR REPLACE FUNCTION is_rolemember(text) RETURNS int LANGUAGE sql AS 'SELECT 1';
CREATE OR REPLACE FUNCTION is_srvrolemember(text) RETURNS int LANGUAGE sql AS 'SELECT 1';
CREATE OR REPLACE FUNCTION has_dbaccess(text) RETURNS int LANGUAGE sql STABLE
  AS $$ SELECT CASE WHEN EXISTS (SELECT 1 FROM pg_database WHERE datname = lower($1)) THEN 1 END $$;

-- The catalogue of CLR types that SqlClient reads with GetSchema("DataTypes") (NHibernate reads it for its
-- reserved words when the session factory is built): PostgreSQL holds none.
CREATE OR REPLACE VIEW sys.assemblies AS SELECT NULL::text AS name, NULL::int AS assembly_id WHERE false;
CREATE OR REPLACE VIEW sys.assembly_types AS SELECT NULL::int AS assembly_id, NULL::text AS assembly_class,
  NULL::boolean AS is_nullable, NULL::boolean AS is_fixed_length, NULL::smallint AS max_length WHERE false;
CREATE OR REPLACE FUNCTION assemblyproperty(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT NULL::text';
CREATE OR REPLACE VIEW sys.types AS SELECT NULL::text AS name, NULL::boolean AS is_nullable, NULL::smallint AS max_length,
  NULL::boolean AS is_table_type WHERE false;

-- SQL Server lets a column under a view be altered or dropped, PostgreSQL refuses: before that the stand-in drops the
-- views over the table (TSql.AlterColumn), which the program makes again.
CREATE OR REPLACE FUNCTION tds_drop_views(tbl text) RETURNS void LANGUAGE plpgsql AS $$
DECLARE
  v text;
BEGIN
  FOR v IN SELECT DISTINCT format('%I.%I', n.nspname, c.relname) FROM pg_depend d JOIN pg_rewrite r ON r.oid = d.objid
    JOIN pg_class c ON c.oid = r.ev_class JOIN pg_namespace n ON n.oid = c.relnamespace
    WHERE d.classid = 'pg_rewrite'::regclass AND d.refobjid = tbl::regclass AND c.oid <> tbl::regclass AND c.relkind = 'v'
  LOOP
    EXECUTE 'DROP VIEW IF EXISTS ' || v || ' CASCADE';
  END LOOP;
END $$;

-- CAST(varbinary AS XML): the bytes are an XML document in UTF-8.
CREATE OR REPLACE FUNCTION tds_bytea_xml(bytea) RETURNS xml LANGUAGE sql IMMUTABLE AS $$ SELECT convert_from($1, 'UTF8')::xml $$;
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_cast WHERE castsource = 'bytea'::regtype AND casttarget = 'xml'::regtype) THEN
    CREATE CAST (bytea AS xml) WITH FUNCTION tds_bytea_xml(bytea);
  END IF;
END $$;

-- FORMAT(date, pattern) with .NET's date patterns (TSql renames it: PostgreSQL's format is another function).
CREATE OR REPLACE FUNCTION tds_format(d timestamp, pattern text) RETURNS text LANGUAGE sql IMMUTABLE
  AS $$ SELECT to_char(d, replace(replace(replace(replace(replace(replace(pattern, 'yyyy', 'YYYY'), 'dd', 'DD'), 'HH', 'HH24'),
    'mm', 'MI'), 'ss', 'SS'), 'fff', 'MS')) $$;

-- The registry value that the install tool reads with xp_instance_regread: the server's backup folder, beside
-- PostgreSQL's data folder (BACKUP DATABASE writes its files there).
CREATE OR REPLACE FUNCTION xp_instance_regread(rootkey text, key text, value_name text, options text DEFAULT NULL) RETURNS text
  LANGUAGE sql STABLE AS $$ SELECT CASE WHEN lower(value_name) = 'backupdirectory'
    THEN regexp_replace(current_setting('data_directory'), '/[^/]+/?$', '') || '/backup' END $$;
