-- The configuration export (ExportTask of 006) of query templates, exported views and the resources' tree; NULL
-- when the area holds nothing. A view's bounds and design, like a canvas's content, go as base64 of their UTF-16
-- text (ExportUnicode), as the import handlers decode them.
CREATE FUNCTION [dbo].[ExportUnicode](s text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
	SELECT encode(string_agg(CASE WHEN c.cp < 65536
		THEN set_byte(set_byte('\x0000'::bytea, 0, c.cp % 256), 1, c.cp / 256)
		ELSE set_byte(set_byte(set_byte(set_byte('\x00000000'::bytea,
			0, (55296 + (c.cp - 65536) / 1024) % 256), 1, (55296 + (c.cp - 65536) / 1024) / 256),
			2, (56320 + (c.cp - 65536) % 1024) % 256), 3, (56320 + (c.cp - 65536) % 1024) / 256) END, ''::bytea ORDER BY c.i), 'base64')
	FROM (SELECT i, ascii(substr(s, i, 1)) AS cp FROM generate_series(1, length(s)) AS i) AS c
$$
GO
CREATE FUNCTION [dbo].[ExportQueryTemplates]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name qts, xmlagg(
		xmlelement(name qt, xmlattributes(q.templateid AS id, q.customid AS cid)) ORDER BY q.templateid))::text
	FROM query_template q WHERE q.customid IS NOT NULL HAVING count(*) > 0
$$
GO
CREATE FUNCTION [dbo].[ExportViews]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name views, xmlagg(
		xmlelement(name view, xmlattributes(v.viewid AS id, v.viewtype AS type, q.customid AS qt, v.ispublic AS public,
			v.isshortcut AS shortcut, v.customid AS cid),
			xmlforest(v.name AS name, v.description AS "desc", v.category AS cat,
				exportunicode(v.bounds) AS bounds, exportunicode(v.design) AS design)) ORDER BY v.viewid))::text
	FROM "view" v JOIN query_template q ON q.templateid = v.templateid
	WHERE v.isexported HAVING count(*) > 0
$$
GO
CREATE FUNCTION [dbo].[ExportResourceFolder](parent uuid) RETURNS xml LANGUAGE plpgsql STABLE AS $$
BEGIN
	RETURN xmlconcat(
		(SELECT xmlagg(xmlelement(name file, xmlattributes(r.resourceid AS id, r.name AS name, r.isstatic AS static),
			xmlforest(r.description AS "desc")) ORDER BY r.name)
		 FROM resource r WHERE NOT r.isfolder AND r.parentid IS NOT DISTINCT FROM parent),
		(SELECT xmlagg(xmlelement(name folder, xmlattributes(r.name AS name), exportresourcefolder(r.resourceid)) ORDER BY r.name)
		 FROM resource r WHERE r.isfolder AND r.parentid IS NOT DISTINCT FROM parent));
END
$$
GO
CREATE FUNCTION [dbo].[ExportResourceTree]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name resources, exportresourcefolder(NULL))::text WHERE EXISTS (SELECT 1 FROM resource)
$$
GO
