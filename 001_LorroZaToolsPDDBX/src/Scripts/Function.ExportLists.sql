-- The configuration export (ExportTask of 006) of report templates (content as base64) and of the processes of the
-- exported entity types, as ReportHandler and ProcessHandler read them back, and of the areas whose tables the
-- install does not hold yet (extensions, selection lists, search groups), which export nothing.
CREATE FUNCTION [dbo].[ExportReports]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name reports, xmlagg(
		xmlelement(name report, xmlattributes(r.reportid AS id, r.isenabled AS enabled, r.isthemed AS themed,
				r.reporttype AS type, r.entitytypeid AS et, r.scriptid AS script),
			xmlforest(r.name AS name, r.description AS "desc", r.templatename AS file, encode(b.content, 'base64') AS blob))
		ORDER BY r.reportid))::text
	FROM report_template r LEFT JOIN blob b ON b.blobid = r.blobid HAVING count(*) > 0
$$
GO
CREATE FUNCTION [dbo].[ExportExtensions]() RETURNS text LANGUAGE sql STABLE AS $$ SELECT NULL::text $$
GO
CREATE FUNCTION [dbo].[ExportSelectionLists]() RETURNS text LANGUAGE sql STABLE AS $$ SELECT NULL::text $$
GO
CREATE FUNCTION [dbo].[ExportSearchGroups]() RETURNS text LANGUAGE sql STABLE AS $$ SELECT NULL::text $$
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
