-- The calls between rule scripts: each script (ScriptID) and the scripts that its content names in an execute,
-- include, is-script or script element (RefScriptID), as the rename of a script (RuleService) finds them.
CREATE FUNCTION [dbo].[RuleScriptReferences]() RETURNS TABLE (scriptid uuid, refscriptid uuid) LANGUAGE sql STABLE AS $$
	SELECT DISTINCT s.scriptid, r.scriptid
	FROM rule_script s
	CROSS JOIN LATERAL unnest(xpath('//*[self::execute or self::include or self::is-script or self::script]/@name',
		CASE WHEN xml_is_well_formed_document(s.contentxml) THEN s.contentxml::xml END)) AS n(name)
	JOIN rule_script r ON lower(r.name) = lower(n.name::text)
	WHERE s.contentxml IS NOT NULL
$$
GO
