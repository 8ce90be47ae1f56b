-- The report templates that canvas documents' elements open (Canvas_Document.References, written from the content
-- on every save): the element, its type and the report's id.
CREATE FUNCTION [dbo].[CanvasReportReferences]() RETURNS TABLE (documentid uuid, elementid uuid, elementtype text, reportid int)
LANGUAGE sql STABLE AS $$
	SELECT DISTINCT d.documentid,
		(xpath('/ref/@id', r.ref))[1]::text::uuid,
		(xpath('/ref/@type', r.ref))[1]::text,
		(xpath('/ref/@report', r.ref))[1]::text::int
	FROM canvas_document d
	CROSS JOIN LATERAL unnest(xpath('/refs/ref[@report]', d."references"::xml)) AS r(ref)
	WHERE d."references" IS NOT NULL
$$
GO
