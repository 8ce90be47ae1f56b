-- The data model of a document type (dt) or, when dt is NULL, of an entity type (et), as the query engine expands
-- it into columns (ExpandedPalette): <model><groups><group n><col .../></group></groups><lists><list id><item/></list>
-- </lists></model>. No table links a type to the extension columns that its forms show (they stand in the canvas
-- content), so a model holds no groups; NULL for an unknown type.
CREATE FUNCTION [dbo].[QueryDataModel](dt INT, et INT) RETURNS NVARCHAR(MAX) LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name model, xmlattributes(dt AS dt, CASE WHEN dt IS NULL THEN et END AS et),
		xmlelement(name groups, ''), xmlelement(name lists, ''))::text
	WHERE (dt IS NOT NULL AND EXISTS (SELECT 1 FROM document_type d WHERE d.doctypeid = dt))
		OR (dt IS NULL AND EXISTS (SELECT 1 FROM entity_type t WHERE t.entitytypeid = et))
$$
GO
