-- The IDs of an entity's descendants, its children first (EntityBase.GetDescendantIDs).
CREATE FUNCTION [dbo].[GetDescendantIDs](id INT) RETURNS TABLE (entityid int) LANGUAGE sql STABLE AS $$
	WITH RECURSIVE d (entityid, depth) AS (
		SELECT e.entityid, 1 FROM entity e WHERE e.parentid = id
		UNION ALL
		SELECT e.entityid, d.depth + 1 FROM entity e JOIN d ON e.parentid = d.entityid
	)
	SELECT d.entityid FROM d ORDER BY d.depth, d.entityid
$$
GO
