-- A resource's path from the library's root, each name after sep: "\Docs\a.pdf" (Resource.GetPath, LoadByPath).
CREATE FUNCTION [dbo].[GetResourcePath](id UNIQUEIDENTIFIER, sep NVARCHAR(MAX)) RETURNS text LANGUAGE sql STABLE AS $$
	WITH RECURSIVE p (parentid, path) AS (
		SELECT r.parentid, sep || r.name FROM resource r WHERE r.resourceid = id
		UNION ALL
		SELECT r.parentid, sep || r.name || p.path FROM resource r JOIN p ON r.resourceid = p.parentid
	)
	SELECT p.path FROM p WHERE p.parentid IS NULL
$$
GO
