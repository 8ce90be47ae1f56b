-- The configuration export (ExportTask of 006) of tags, named expressions, system variables and rule script tags,
-- each area one XML element as its import handler reads it back; NULL when the area holds nothing.
CREATE FUNCTION [dbo].[ExportTags]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name tags, xmlagg(
		xmlelement(name tag, xmlattributes(t.name AS name), xmlforest(t.description AS "desc")) ORDER BY t.name))::text
	FROM tag t HAVING count(*) > 0
$$
GO
CREATE FUNCTION [dbo].[ExportExpressions]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name expressions, xmlagg(
		xmlelement(name exp, xmlattributes(x.name AS name), xmlforest(x.description AS "desc", x.text AS "text")) ORDER BY x.name))::text
	FROM named_expression x HAVING count(*) > 0
$$
GO
CREATE FUNCTION [dbo].[ExportVariables]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name variables, xmlagg(
		xmlelement(name var, xmlattributes(v.variableid AS id, v.name AS name, v.type AS type),
			xmlforest(v.description AS "desc", v.currentvalue AS "value")) ORDER BY v.name))::text
	FROM system_variable v HAVING count(*) > 0
$$
GO
CREATE FUNCTION [dbo].[ExportRuleScriptTags]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name "ruleScriptTags", xmlagg(
		xmlelement(name tag, xmlattributes(t.name AS name, t.color AS color), xmlforest(t.description AS "desc")) ORDER BY t.name))::text
	FROM rule_script_tag t HAVING count(*) > 0
$$
GO
