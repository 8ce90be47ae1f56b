-- The list data of an extension (ListDataPalette), in QueryDataModel's shape: one group named after the form's
-- folder (name), with a <col/> for each of the extension's columns (ex extension, id column, cn its column in the
-- extension's table, tn that table, n its name, ct its kind, f format, dp decimal places, sl and lt the selection
-- list and its data type, i and l a yes/no column's icon and label); NULL for an unknown extension. A multiple
-- selection column goes without its list (sl), as no list of its items is given, and so adds no query columns.
CREATE FUNCTION [dbo].[QueryListData](id INT, name NVARCHAR(256)) RETURNS NVARCHAR(MAX) LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name model, xmlattributes(x.extensionid AS ex),
		xmlelement(name groups, xmlelement(name "group", xmlattributes(QueryListData.name AS n),
			(SELECT xmlagg(xmlelement(name col, xmlattributes(c.extensionid AS ex, c.columnid AS id,
				COALESCE(c.columnname, 'Col_' || c.columnindex) AS cn, COALESCE(x.tablename, 'Extension_' || x.extensionid) AS tn,
				c.name AS n, t.customid AS ct, c.format AS f, c.datascale AS dp, CASE WHEN t.customid = 'single' THEN c.listid END AS sl, l.datatype AS lt,
				c.icon AS i, c.label AS l)) ORDER BY c.columnindex, c.columnid)
			 FROM extension_column c JOIN extension_column_type t ON t.columntypeid = c.columntypeid
			 LEFT JOIN selection_list l ON l.listid = c.listid
			 WHERE c.extensionid = x.extensionid))),
		xmlelement(name lists, ''))::text
	FROM extension x WHERE x.extensionid = QueryListData.id
$$
GO
