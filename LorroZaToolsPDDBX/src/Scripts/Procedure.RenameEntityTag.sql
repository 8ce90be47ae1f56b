-- A tag renamed (EntityTags.Rename, when a tag is renamed): the entities that carry it, whatever its case, carry
-- the new name instead; Entity_Tag follows through its trigger.
CREATE FUNCTION [dbo].[RenameEntityTag](old NVARCHAR(128), new NVARCHAR(128)) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	UPDATE entity e SET tags = (
		SELECT '|' || string_agg(DISTINCT CASE WHEN lower(t) = lower(old) THEN new ELSE t END, '|') || '|'
		FROM unnest(string_to_array(e.tags, '|')) AS t WHERE t <> '')
	WHERE e.entityid IN (SELECT entityid FROM entity_tag WHERE lower(tag) = lower(old));
END
$$
GO
