-- The configuration export (ExportTask of 006) of the entity types that are not built in (the list, then each type
-- with its links, canvases, view and explorer folders) and of the document types, as EntityTypeHandler and
-- DocumentTypeHandler read them back. Links go only to exported types, as the import resolves them among those.
-- A folder's form goes with its type, list extension, default document type, template path, canvas and view; the
-- settings kept in its extended properties are not exported.
CREATE FUNCTION [dbo].[ExportFolders](parent INT) RETURNS xml LANGUAGE plpgsql STABLE AS $$
BEGIN
	RETURN (SELECT xmlagg(xmlelement(name folder, xmlattributes(f.folderid AS id, f.customid AS cid, f.icon AS icon,
			f.isactive AS active, f.ishidden AS hidden, f.istab AS tab, x.name AS nex),
			xmlforest(f.name AS name, f.description AS "desc"),
			(SELECT xmlelement(name form, xmlattributes(t.customid AS type, m.extensionid AS ext, m.doctypeid AS doc),
				xmlforest(getresourcepath(m.resourceid, '/') AS path, exportunicode(d.content) AS doc,
					exportunicode(v.bounds) AS bounds, exportunicode(v.design) AS design))
			 FROM form m JOIN form_type t ON t.formtypeid = m.formtypeid
			 LEFT JOIN canvas_document d ON d.documentid = m.documentid LEFT JOIN "view" v ON v.viewid = m.viewid
			 WHERE m.formid = f.formid),
			exportfolders(f.folderid)) ORDER BY f.sequence, f.folderid)
		FROM explorer_folder f LEFT JOIN named_expression x ON x.expressionid = f.expressionid
		WHERE f.parentid = parent);
END
$$
GO
CREATE FUNCTION [dbo].[ExportEntityTypes]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name types, xmlagg(xmlelement(name type, xmlattributes(t.entitytypeid AS id)) ORDER BY t.entitytypeid))::text
	FROM entity_type t WHERE NOT t.isbuiltin HAVING count(*) > 0
$$
GO
CREATE FUNCTION [dbo].[ExportEntityType](id INT) RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name "entType", xmlattributes(t.entitytypeid AS id, t.customid AS cid, t.icon AS icon,
			t.isexplorable AS explorable, t.isroot AS root, t.isshortcut AS shortcut, t.issecurable AS securable,
			t.isparentsecuritycopied AS "copySecurity", t.rootfolderid AS folder, t.doctypeid AS doc),
		xmlforest(t.name AS name, t.description AS "desc"),
		(SELECT xmlagg(xmlelement(name link, xmlattributes(l.childtypeid AS type)) ORDER BY l.childtypeid)
		 FROM entity_type_link l JOIN entity_type c ON c.entitytypeid = l.childtypeid
		 WHERE l.parenttypeid = t.entitytypeid AND NOT c.isbuiltin),
		xmlforest((SELECT exportunicode(d.content) FROM canvas_document d WHERE d.documentid = t.createcanvasid) AS "createDoc",
			(SELECT exportunicode(d.content) FROM canvas_document d WHERE d.documentid = t.propertiescanvasid) AS "propsDoc"),
		(SELECT xmlelement(name view, xmlforest(exportunicode(v.bounds) AS bounds, exportunicode(v.design) AS design))
		 FROM "view" v WHERE v.viewid = t.viewid),
		exportfolders(t.rootfolderid))::text
	FROM entity_type t WHERE t.entitytypeid = id
$$
GO
CREATE FUNCTION [dbo].[ExportDocumentTypes]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name "docTypes", xmlagg(
		xmlelement(name "docType", xmlattributes(d.doctypeid AS id, d.customid AS cid, d.isassignable AS assignable,
				d.isdefault AS "default"),
			xmlforest(d.name AS name, d.description AS "desc", d.category AS category),
			(SELECT xmlagg(xmlelement(name link, xmlattributes(l.entitytypeid AS type)) ORDER BY l.entitytypeid)
			 FROM document_type_link l JOIN entity_type t ON t.entitytypeid = l.entitytypeid
			 WHERE l.doctypeid = d.doctypeid AND NOT t.isbuiltin),
			xmlforest((SELECT exportunicode(c.content) FROM canvas_document c WHERE c.documentid = d.canvasid) AS doc))
		ORDER BY d.doctypeid))::text
	FROM document_type d HAVING count(*) > 0
$$
GO
