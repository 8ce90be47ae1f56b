-- An explorer folder's path below its entity type's root folder, the names joined by "\": "Documents\Letters"
-- (ExplorerFolder.GetVirtualPath).
CREATE FUNCTION [dbo].[GetFolderPath](id INT) RETURNS text LANGUAGE sql STABLE AS $$
	SELECT string_agg(a.name, '\' ORDER BY a.depth DESC) FROM GetFolderAncestors(id) a WHERE a.parentid IS NOT NULL
$$
GO
