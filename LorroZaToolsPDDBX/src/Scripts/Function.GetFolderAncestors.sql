-- An explorer folder and its ancestors with their height above it (0 for itself), for the folder queries that test
-- or name its place in the tree (ExplorerFolder.IsAncestorOf, GetFolderPath).
CREATE FUNCTION [dbo].[GetFolderAncestors](id INT) RETURNS TABLE (folderid int, parentid int, name text, depth int) LANGUAGE sql STABLE AS $$
	WITH RECURSIVE a (folderid, parentid, name, depth) AS (
		SELECT f.folderid, f.parentid, f.name::text, 0 FROM explorer_folder f WHERE f.folderid = id
		UNION ALL
		SELECT f.folderid, f.parentid, f.name::text, a.depth + 1 FROM explorer_folder f JOIN a ON f.folderid = a.parentid
	)
	SELECT a.folderid, a.parentid, a.name, a.depth FROM a
$$
GO
