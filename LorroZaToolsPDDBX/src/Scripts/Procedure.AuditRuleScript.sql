-- Audits a rule script (LorroZa.Core.Rules.RuleScript, Auditable): its Auditable properties carry no id, so the
-- script is found by its name, which is unique. NHibernate batches its statements: a new or renamed script's own
-- row may be written after its audit row, and then the trigger below gives that audit row its id.
CREATE FUNCTION [log].[AuditRuleScript](auditEvent INT, name NVARCHAR(256) DEFAULT NULL, [desc] NVARCHAR(MAX) DEFAULT NULL,
	category NVARCHAR(256) DEFAULT NULL, isBuiltIn BIT DEFAULT NULL, isHidden BIT DEFAULT NULL, sequence1 INT DEFAULT NULL,
	sequence2 INT DEFAULT NULL, tags NVARCHAR(MAX) DEFAULT NULL, content VARBINARY(MAX) DEFAULT NULL,
	rowCreatedBy NVARCHAR(256) DEFAULT NULL, rowCreatedDate DATETIME DEFAULT NULL, rowChangedBy NVARCHAR(256) DEFAULT NULL,
	rowChangedDate DATETIME DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log.rule_script (auditevent, auditdate, scriptid, name, description, category, isbuiltin, ishidden,
		sequence1, sequence2, tags, content, createdby, createddate, changedby, changeddate)
	SELECT auditEvent, now(), (SELECT s.scriptid FROM rule_script s WHERE lower(s.name) = lower($2)), $2, $3,
		category, isBuiltIn, isHidden, sequence1, sequence2, tags, content, rowCreatedBy, rowCreatedDate, rowChangedBy,
		rowChangedDate;
END
$$
GO
CREATE FUNCTION [log].[Rule_Script_ID]() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
	UPDATE log.rule_script SET scriptid = NEW.scriptid WHERE scriptid IS NULL AND lower(name) = lower(NEW.name);
	RETURN NEW;
END
$$
GO
CREATE TRIGGER rule_script_id AFTER INSERT OR UPDATE OF name ON rule_script FOR EACH ROW EXECUTE FUNCTION log.rule_script_id()
GO
