-- A tag deleted (EntityTags.Remove): taken off every entity that carries it, whatever its case.
CREATE FUNCTION [dbo].[RemoveEntityTag](tag NVARCHAR(128)) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	UPDATE entity e SET tags = (
		SELECT '|' || string_agg(t, '|') || '|'
		FROM unnest(string_to_array(e.tags, '|')) AS t WHERE t <> '' AND lower(t) <> lower(tag))
	WHERE e.entityid IN (SELECT et.entityid FROM entity_tag et WHERE lower(et.tag) = lower(RemoveEntityTag.tag));
END
$$
GO
