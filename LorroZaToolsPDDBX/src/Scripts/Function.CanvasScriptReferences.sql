-- The rule scripts that canvas documents call (Canvas_Document.References, written from the content on every
-- save): the document's own script (ElementID null) and those of its elements, with the element's type.
CREATE FUNCTION [dbo].[CanvasScriptReferences]() RETURNS TABLE (documentid uuid, elementid uuid, elementtype text, scriptid uuid)
LANGUAGE sql STABLE AS $$
	SELECT DISTINCT d.documentid,
		(xpath('/ref/@id', r.ref))[1]::text::uuid,
		CASE WHEN (xpath('/ref/@id', r.ref))[1] IS NOT NULL THEN (xpath('/ref/@type', r.ref))[1]::text END,
		(xpath('/ref/@script', r.ref))[1]::text::uuid
	FROM canvas_document d
	CROSS JOIN LATERAL unnest(xpath('/refs/ref[@script]', d."references"::xml)) AS r(ref)
	WHERE d."references" IS NOT NULL
$$
GO
