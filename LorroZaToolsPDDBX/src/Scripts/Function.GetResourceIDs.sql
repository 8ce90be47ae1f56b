-- A resource and its descendants with their depth below it (0 for itself), for the resource queries that count,
-- list or test a subtree (Resource.GetResourceIDs, GetResourceCount, IsDescendantOf).
CREATE FUNCTION [dbo].[GetResourceIDs](id UNIQUEIDENTIFIER) RETURNS TABLE (resourceid uuid, depth int) LANGUAGE sql STABLE AS $$
	WITH RECURSIVE d (resourceid, depth) AS (
		SELECT r.resourceid, 0 FROM resource r WHERE r.resourceid = id
		UNION ALL
		SELECT r.resourceid, d.depth + 1 FROM resource r JOIN d ON r.parentid = d.resourceid
	)
	SELECT d.resourceid, d.depth FROM d
$$
GO
