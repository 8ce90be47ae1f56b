-- The configuration export (ExportTask of 006) of report templates (content as base64), the processes of the
-- exported entity types, selection lists, extensions with their columns (a reference column's view as its bounds and
-- design) and search groups, as their import handlers read them back; NULL when the area holds nothing.
CREATE FUNCTION [dbo].[ExportReports]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name reports, xmlagg(
		xmlelement(name report, xmlattributes(r.reportid AS id, r.isenabled AS enabled, r.isthemed AS themed,
				r.reporttype AS type, r.entitytypeid AS et, r.scriptid AS script),
			xmlforest(r.name AS name, r.description AS "desc", r.templatename AS file, encode(b.content, 'base64') AS blob))
		ORDER BY r.reportid))::text
	FROM report_template r LEFT JOIN blob b ON b.blobid = r.blobid HAVING count(*) > 0
$$
GO
CREATE FUNCTION [dbo].[ExportSelectionLists]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name "selectionLists", xmlagg(
		xmlelement(name list, xmlattributes(l.listid AS id, l.datatype AS type, l.datascale AS scale, l.customid AS cid),
			xmlforest(l.name AS name, l.description AS "desc"),
			(SELECT xmlagg(xmlelement(name item, xmlattributes(i.listitemid AS id, i.value AS value, i.icon AS icon,
					i.isdisabled AS disabled, i.customid AS cid), xmlforest(i.name AS name)) ORDER BY i.sequence, i.listitemid)
			 FROM selection_list_item i WHERE i.listid = l.listid)) ORDER BY l.listid))::text
	FROM selection_list l HAVING count(*) > 0
$$
GO
CREATE FUNCTION [dbo].[ExportExtensions]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name extensions, xmlagg(
		xmlelement(name ext, xmlattributes(x.extensionid AS id, x.tablename AS dbn, x.islist AS list, x.customid AS cid),
			xmlforest(x.name AS name, x.description AS "desc"),
			(SELECT xmlagg(xmlelement(name col, xmlattributes(c.columnid AS id, t.customid AS type, c.columnname AS dbn,
					c.isreadonly AS readonly, c.icon AS icon, c.label AS label, c.minconstraint AS min, c.maxconstraint AS max,
					c.format AS format, c.datascale AS scale, c.listid AS list, c.customid AS cid, c.isunique AS "unique"),
				xmlforest(c.name AS name, c.description AS "desc", c.tooltip AS tip,
					exportunicode(v.bounds) AS bounds, exportunicode(v.design) AS design)) ORDER BY c.columnindex, c.columnid)
			 FROM extension_column c JOIN extension_column_type t ON t.columntypeid = c.columntypeid
			 LEFT JOIN "view" v ON v.viewid = c.viewid
			 WHERE c.extensionid = x.extensionid)) ORDER BY x.extensionid))::text
	FROM extension x HAVING count(*) > 0
$$
GO
CREATE FUNCTION [dbo].[ExportSearchGroups]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name search, xmlagg(
		xmlelement(name "group", xmlattributes(g.doctypeid AS dt, g.enttypeid AS et), xmlforest(g.name AS name),
			(SELECT xmlagg(xmlelement(name item, xmlattributes(i.columnid AS col)) ORDER BY i.columnid)
			 FROM search_group_item i WHERE i.groupid = g.groupid)) ORDER BY g.name))::text
	FROM search_group g LEFT JOIN entity_type t ON t.entitytypeid = g.enttypeid
	WHERE g.enttypeid IS NULL OR NOT t.isbuiltin HAVING count(*) > 0
$$
GO
CREATE FUNCTION [dbo].[ExportProcesses]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name processes, xmlagg(
		xmlelement(name proc, xmlattributes(p.entitytypeid AS type, p.isactive AS active),
			xmlforest(p.name AS name, p.description AS "desc"),
			(SELECT xmlagg(xmlelement(name stat, xmlattributes(s.statusid AS id, s.icon AS icon, s.customid AS cid),
				xmlforest(s.name AS name, s.description AS "desc")) ORDER BY s.statusid)
			 FROM process_status s WHERE s.processid = p.processid),
			(SELECT xmlagg(xmlelement(name node, xmlattributes(k.nodeclass AS type, k.nodeid AS id, k.icon AS icon, k.customid AS cid),
				xmlforest(k.name AS name, k.description AS "desc"),
				(SELECT xmlelement(name hidden, xmlagg(xmlelement(name folder, xmlattributes(h.folderid AS id))))
				 FROM process_key_folder h WHERE h.keyid = k.nodeid HAVING count(*) > 0),
				(SELECT xmlagg(xmlelement(name node, xmlattributes(g.nodeclass AS type, g.nodeid AS id, g.icon AS icon, g.customid AS cid),
					xmlforest(g.name AS name, g.description AS "desc"),
					(SELECT xmlagg(xmlelement(name node, xmlattributes(d.nodeclass AS type, d.nodeid AS id, d.icon AS icon,
							x.ishidden AS hidden, e.name AS nex, d.customid AS cid, x.stageid AS stage, x.statusid AS stat),
						xmlforest(d.name AS name, d.description AS "desc",
							array_to_string(array_remove(string_to_array(x.tagsadded, '|'), ''), ',') AS added,
							array_to_string(array_remove(string_to_array(x.tagsremoved, '|'), ''), ',') AS removed)) ORDER BY d.sequence, d.nodeid)
					 FROM process_node d LEFT JOIN process_decision x ON x.nodeid = d.nodeid
					 LEFT JOIN named_expression e ON e.expressionid = x.expressionid
					 WHERE d.parentid = g.nodeid)) ORDER BY g.sequence, g.nodeid)
				 FROM process_node g WHERE g.parentid = k.nodeid)) ORDER BY k.sequence, k.nodeid)
			 FROM process_node k WHERE k.processid = p.processid AND k.parentid IS NULL)) ORDER BY p.processid))::text
	FROM process p JOIN entity_type t ON t.entitytypeid = p.entitytypeid
	WHERE NOT t.isbuiltin HAVING count(*) > 0
$$
GO
