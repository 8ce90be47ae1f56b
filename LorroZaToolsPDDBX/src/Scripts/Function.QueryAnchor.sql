-- The anchor paths of the query engine (AnchorSearch): each entity type (<type id name/>) and every chain of types
-- that the parent links allow, the target first and its ancestors after it (<path depth types/>, depth the number of
-- ancestors, types the IDs joined by commas). A type met twice ends the chain.
CREATE FUNCTION [dbo].[QueryAnchor]() RETURNS NVARCHAR(MAX) LANGUAGE sql STABLE AS $$
	WITH RECURSIVE p (ids, depth) AS (
		SELECT ARRAY[t.entitytypeid], 0 FROM entity_type t
		UNION ALL
		SELECT p.ids || l.parenttypeid, p.depth + 1
		FROM p JOIN entity_type_link l ON l.childtypeid = p.ids[p.depth + 1]
		WHERE NOT l.parenttypeid = ANY (p.ids)
	)
	SELECT xmlelement(name anchor,
		(SELECT xmlagg(xmlelement(name type, xmlattributes(t.entitytypeid AS id, t.name AS name)) ORDER BY t.entitytypeid)
		 FROM entity_type t),
		(SELECT xmlagg(xmlelement(name path, xmlattributes(p.depth AS depth, array_to_string(p.ids, ',') AS types))
			ORDER BY p.depth, p.ids) FROM p))::text
$$
GO
