-- Keeps Entity_Tag in step with Entity.Tags (|a|b|) on every insert and change of an entity.
CREATE FUNCTION [dbo].[Entity_Tags]() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
	IF TG_OP = 'UPDATE' AND NEW.tags IS NOT DISTINCT FROM OLD.tags THEN RETURN NEW; END IF;
	DELETE FROM entity_tag WHERE entityid = NEW.entityid;
	INSERT INTO entity_tag (entityid, tag)
		SELECT DISTINCT NEW.entityid, t FROM unnest(string_to_array(NEW.tags, '|')) AS t WHERE t <> '';
	RETURN NEW;
END
$$
GO
CREATE TRIGGER entity_tags AFTER INSERT OR UPDATE ON entity FOR EACH ROW EXECUTE FUNCTION entity_tags()
GO
