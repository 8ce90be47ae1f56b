-- The configuration export (ExportTask of 006) of the exported system settings, security groups, themes, rule
-- scripts (content as base64) and jobs, each area one XML element as its import handler reads it back; NULL when
-- the area holds nothing.
CREATE FUNCTION [dbo].[ExportSettings]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name settings, xmlagg(
		xmlelement(name setting, xmlattributes(s.settingid AS id), xmlforest(s.currentvalue AS "value")) ORDER BY s.settingid))::text
	FROM system_setting s WHERE s.isexported HAVING count(*) > 0
$$
GO
CREATE FUNCTION [dbo].[ExportGroups]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name groups, xmlagg(
		xmlelement(name grp, xmlattributes(g.name AS name), xmlforest(g.description AS "desc")) ORDER BY g.name))::text
	FROM "identity" g WHERE g.identitytype = 1 HAVING count(*) > 0
$$
GO
CREATE FUNCTION [dbo].[ExportThemes]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name themes, xmlagg(
		xmlelement(name theme, xmlattributes(t.customid AS id, t.isdefault AS "default", t.isenabled AS enabled,
			t.isdark AS dark, t.isextended AS extended),
			xmlforest(t.name AS name, t.description AS "desc", t.editortheme AS editor, t.colorvalues AS colors)) ORDER BY t.name))::text
	FROM theme t HAVING count(*) > 0
$$
GO
CREATE FUNCTION [dbo].[ExportRules]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name rules, xmlagg(
		xmlelement(name script, xmlattributes(s.scriptid AS id),
			xmlforest(s.name AS name, s.category AS cat, s.description AS "desc", s.tags AS tags,
				encode(s.content, 'base64') AS blob)) ORDER BY s.name))::text
	FROM rule_script s HAVING count(*) > 0
$$
GO
CREATE FUNCTION [dbo].[ExportJobs]() RETURNS text LANGUAGE sql STABLE AS $$
	SELECT xmlelement(name jobs, xmlagg(
		xmlelement(name job, xmlattributes(j.jobid AS id, j.paused AS paused),
			xmlforest(j.name AS name, j.description AS "desc", j.runas AS "runAs", j.notifyonerror AS "onError",
				j.notifyonsuccess AS "onSuccess", j.scriptid AS script, j.startat AS "startAt", j.endat AS "endAt",
				j.recurrence AS recur, j.year AS year, j.month AS month, j.day AS day, j.hour AS hour, j.minute AS min,
				j.days AS days, j.increment AS inc, j.expression AS expr)) ORDER BY j.name))::text
	FROM job j HAVING count(*) > 0
$$
GO
