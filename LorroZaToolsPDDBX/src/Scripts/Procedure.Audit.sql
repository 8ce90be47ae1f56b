-- The audit procedures ([log].[Audit<Name>], see Schema.log.sql) of the Auditable classes other than the rule
-- scripts (Procedure.AuditRuleScript.sql): each takes the event and the parameters that AuditEngine sends for
-- that class (the Auditable properties of every class audited under that name) and writes them to [log].[<Name>].
CREATE FUNCTION [log].[AuditACE](auditEvent INT, [AclId] INT DEFAULT NULL, [Allowed] INT DEFAULT NULL, [Denied] INT DEFAULT NULL, [IdentityId] INT DEFAULT NULL, [ReadAllowed] INT DEFAULT NULL, [ReadDenied] INT DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."ace" (auditevent, auditdate, "aclid", "allowed", "denied", "identityid", "readallowed", "readdenied", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate") VALUES ($1, now(), $2, $3, $4, $5, $6, $7, $8, $9, $10, $11);
END
$$
GO

CREATE FUNCTION [log].[AuditACL](auditEvent INT, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."acl" (auditevent, auditdate, "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate") VALUES ($1, now(), $2, $3, $4, $5);
END
$$
GO

CREATE FUNCTION [log].[AuditDocumentType](auditEvent INT, [CanvasID] UNIQUEIDENTIFIER DEFAULT NULL, [Category] NVARCHAR(MAX) DEFAULT NULL, [CustomId] NVARCHAR(MAX) DEFAULT NULL, [desc] NVARCHAR(MAX) DEFAULT NULL, [IsAssignable] BIT DEFAULT NULL, [IsDefault] BIT DEFAULT NULL, [name] NVARCHAR(MAX) DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."documenttype" (auditevent, auditdate, "canvasid", "category", "customid", "desc", "isassignable", "isdefault", "name", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate") VALUES ($1, now(), $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12);
END
$$
GO

CREATE FUNCTION [log].[AuditEntity](auditEvent INT, [aclID] INT DEFAULT NULL, [desc] NVARCHAR(MAX) DEFAULT NULL, [entityTypeID] INT DEFAULT NULL, [Icon] NVARCHAR(MAX) DEFAULT NULL, [Name] NVARCHAR(MAX) DEFAULT NULL, [ParentID] INT DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL, [Status] INT DEFAULT NULL, [tags] NVARCHAR(MAX) DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."entity" (auditevent, auditdate, "aclid", "desc", "entitytypeid", "icon", "name", "parentid", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate", "status", "tags") VALUES ($1, now(), $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13);
END
$$
GO

CREATE FUNCTION [log].[AuditEntityProcess](auditEvent INT, [EntityId] INT DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL, [StageId] INT DEFAULT NULL, [StatusId] INT DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."entityprocess" (auditevent, auditdate, "entityid", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate", "stageid", "statusid") VALUES ($1, now(), $2, $3, $4, $5, $6, $7, $8);
END
$$
GO

CREATE FUNCTION [log].[AuditEntityType](auditEvent INT, [aclID] INT DEFAULT NULL, [CreateCanvasID] UNIQUEIDENTIFIER DEFAULT NULL, [CreatorAllowed] INT DEFAULT NULL, [CreatorDenied] INT DEFAULT NULL, [CustomId] NVARCHAR(MAX) DEFAULT NULL, [desc] NVARCHAR(MAX) DEFAULT NULL, [docTypeID] INT DEFAULT NULL, [Icon] NVARCHAR(MAX) DEFAULT NULL, [IsBuiltIn] BIT DEFAULT NULL, [IsExplorable] BIT DEFAULT NULL, [IsParentSecurityCopied] BIT DEFAULT NULL, [IsRoot] BIT DEFAULT NULL, [IsSecurable] BIT DEFAULT NULL, [IsShortcut] BIT DEFAULT NULL, [Name] NVARCHAR(MAX) DEFAULT NULL, [PropertiesCanvasID] UNIQUEIDENTIFIER DEFAULT NULL, [rootFolderID] INT DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL, [viewID] INT DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."entitytype" (auditevent, auditdate, "aclid", "createcanvasid", "creatorallowed", "creatordenied", "customid", "desc", "doctypeid", "icon", "isbuiltin", "isexplorable", "isparentsecuritycopied", "isroot", "issecurable", "isshortcut", "name", "propertiescanvasid", "rootfolderid", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate", "viewid") VALUES ($1, now(), $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19, $20, $21, $22, $23);
END
$$
GO

CREATE FUNCTION [log].[AuditEntityTypeLink](auditEvent INT, [ChildTypeId] INT DEFAULT NULL, [ParentTypeId] INT DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."entitytypelink" (auditevent, auditdate, "childtypeid", "parenttypeid", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate") VALUES ($1, now(), $2, $3, $4, $5, $6, $7);
END
$$
GO

CREATE FUNCTION [log].[AuditExplorerFolder](auditEvent INT, [CustomID] NVARCHAR(MAX) DEFAULT NULL, [desc] NVARCHAR(MAX) DEFAULT NULL, [EntityTypeID] INT DEFAULT NULL, [ExpressionID] UNIQUEIDENTIFIER DEFAULT NULL, [formID] INT DEFAULT NULL, [Icon] NVARCHAR(MAX) DEFAULT NULL, [IsActive] BIT DEFAULT NULL, [IsHidden] BIT DEFAULT NULL, [IsTab] BIT DEFAULT NULL, [name] NVARCHAR(MAX) DEFAULT NULL, [parentID] INT DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL, [Sequence] INT DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."explorerfolder" (auditevent, auditdate, "customid", "desc", "entitytypeid", "expressionid", "formid", "icon", "isactive", "ishidden", "istab", "name", "parentid", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate", "sequence") VALUES ($1, now(), $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17);
END
$$
GO

CREATE FUNCTION [log].[AuditExtension](auditEvent INT, [CustomId] NVARCHAR(MAX) DEFAULT NULL, [desc] NVARCHAR(MAX) DEFAULT NULL, [IsListData] BIT DEFAULT NULL, [name] NVARCHAR(MAX) DEFAULT NULL, [NextIndex] INT DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL, [TableName] NVARCHAR(MAX) DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."extension" (auditevent, auditdate, "customid", "desc", "islistdata", "name", "nextindex", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate", "tablename") VALUES ($1, now(), $2, $3, $4, $5, $6, $7, $8, $9, $10, $11);
END
$$
GO

CREATE FUNCTION [log].[AuditExtensionColumn](auditEvent INT, [ColumnClass] NVARCHAR(MAX) DEFAULT NULL, [ColumnIndex] INT DEFAULT NULL, [ColumnName] NVARCHAR(MAX) DEFAULT NULL, [ColumnTypeId] INT DEFAULT NULL, [CustomId] NVARCHAR(MAX) DEFAULT NULL, [DataScale] INT DEFAULT NULL, [DataSize] INT DEFAULT NULL, [desc] NVARCHAR(MAX) DEFAULT NULL, [ExtensionId] INT DEFAULT NULL, [Format] NVARCHAR(MAX) DEFAULT NULL, [Icon] NVARCHAR(MAX) DEFAULT NULL, [IsReadOnly] BIT DEFAULT NULL, [IsUnique] BIT DEFAULT NULL, [Label] NVARCHAR(MAX) DEFAULT NULL, [ListId] INT DEFAULT NULL, [MaxConstraint] NVARCHAR(MAX) DEFAULT NULL, [MinConstraint] NVARCHAR(MAX) DEFAULT NULL, [name] NVARCHAR(MAX) DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL, [Tooltip] NVARCHAR(MAX) DEFAULT NULL, [viewId] INT DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."extensioncolumn" (auditevent, auditdate, "columnclass", "columnindex", "columnname", "columntypeid", "customid", "datascale", "datasize", "desc", "extensionid", "format", "icon", "isreadonly", "isunique", "label", "listid", "maxconstraint", "minconstraint", "name", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate", "tooltip", "viewid") VALUES ($1, now(), $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19, $20, $21, $22, $23, $24, $25);
END
$$
GO

CREATE FUNCTION [log].[AuditFile](auditEvent INT, [aclID] INT DEFAULT NULL, [ContainerId] INT DEFAULT NULL, [desc] NVARCHAR(MAX) DEFAULT NULL, [docTypeId] INT DEFAULT NULL, [entityTypeID] INT DEFAULT NULL, [Extension] NVARCHAR(MAX) DEFAULT NULL, [FileSize] BIGINT DEFAULT NULL, [folderId] INT DEFAULT NULL, [Icon] NVARCHAR(MAX) DEFAULT NULL, [Name] NVARCHAR(MAX) DEFAULT NULL, [ParentID] INT DEFAULT NULL, [RepositoryName] NVARCHAR(MAX) DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL, [Status] INT DEFAULT NULL, [tags] NVARCHAR(MAX) DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."file" (auditevent, auditdate, "aclid", "containerid", "desc", "doctypeid", "entitytypeid", "extension", "filesize", "folderid", "icon", "name", "parentid", "repositoryname", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate", "status", "tags") VALUES ($1, now(), $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19);
END
$$
GO

CREATE FUNCTION [log].[AuditFileContainer](auditEvent INT, [RepositoryId] INT DEFAULT NULL, [RepositoryName] NVARCHAR(MAX) DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."filecontainer" (auditevent, auditdate, "repositoryid", "repositoryname", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate") VALUES ($1, now(), $2, $3, $4, $5, $6, $7);
END
$$
GO

CREATE FUNCTION [log].[AuditFileRepository](auditEvent INT, [desc] NVARCHAR(MAX) DEFAULT NULL, [FilesPerContainer] INT DEFAULT NULL, [name] NVARCHAR(MAX) DEFAULT NULL, [RecoveryAge] INT DEFAULT NULL, [RootPath] NVARCHAR(MAX) DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."filerepository" (auditevent, auditdate, "desc", "filespercontainer", "name", "recoveryage", "rootpath", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate") VALUES ($1, now(), $2, $3, $4, $5, $6, $7, $8, $9, $10);
END
$$
GO

CREATE FUNCTION [log].[AuditFileType](auditEvent INT, [Extension] NVARCHAR(MAX) DEFAULT NULL, [Icon] NVARCHAR(MAX) DEFAULT NULL, [IsBuiltIn] BIT DEFAULT NULL, [IsTextFile] BIT DEFAULT NULL, [MimeType] NVARCHAR(MAX) DEFAULT NULL, [Name] NVARCHAR(MAX) DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."filetype" (auditevent, auditdate, "extension", "icon", "isbuiltin", "istextfile", "mimetype", "name", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate") VALUES ($1, now(), $2, $3, $4, $5, $6, $7, $8, $9, $10, $11);
END
$$
GO

CREATE FUNCTION [log].[AuditForm](auditEvent INT, [docTypeID] INT DEFAULT NULL, [DocumentId] UNIQUEIDENTIFIER DEFAULT NULL, [ExtensionID] INT DEFAULT NULL, [extProps] NVARCHAR(MAX) DEFAULT NULL, [FormClass] NVARCHAR(MAX) DEFAULT NULL, [formTypeId] INT DEFAULT NULL, [resourceId] UNIQUEIDENTIFIER DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL, [viewID] INT DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."form" (auditevent, auditdate, "doctypeid", "documentid", "extensionid", "extprops", "formclass", "formtypeid", "resourceid", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate", "viewid") VALUES ($1, now(), $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13);
END
$$
GO

CREATE FUNCTION [log].[AuditGroupMember](auditEvent INT, [GroupId] INT DEFAULT NULL, [MemberId] INT DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."groupmember" (auditevent, auditdate, "groupid", "memberid", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate") VALUES ($1, now(), $2, $3, $4, $5, $6, $7);
END
$$
GO

CREATE FUNCTION [log].[AuditIdentity](auditEvent INT, [Department] NVARCHAR(MAX) DEFAULT NULL, [desc] NVARCHAR(MAX) DEFAULT NULL, [Email] NVARCHAR(MAX) DEFAULT NULL, [FirstName] NVARCHAR(MAX) DEFAULT NULL, [FullName] NVARCHAR(MAX) DEFAULT NULL, [IdentityClass] NVARCHAR(MAX) DEFAULT NULL, [IdentityType] INT DEFAULT NULL, [IsApproved] BIT DEFAULT NULL, [IsDisabled] BIT DEFAULT NULL, [IsLocked] BIT DEFAULT NULL, [IsPasswordChangeRequired] BIT DEFAULT NULL, [IsVerified] BIT DEFAULT NULL, [LastLogin] DATETIME DEFAULT NULL, [LastName] NVARCHAR(MAX) DEFAULT NULL, [LastSync] DATETIME DEFAULT NULL, [LicenseType] INT DEFAULT NULL, [name] NVARCHAR(MAX) DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL, [Title] NVARCHAR(MAX) DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."identity" (auditevent, auditdate, "department", "desc", "email", "firstname", "fullname", "identityclass", "identitytype", "isapproved", "isdisabled", "islocked", "ispasswordchangerequired", "isverified", "lastlogin", "lastname", "lastsync", "licensetype", "name", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate", "title") VALUES ($1, now(), $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19, $20, $21, $22, $23);
END
$$
GO

CREATE FUNCTION [log].[AuditProcess](auditEvent INT, [desc] NVARCHAR(MAX) DEFAULT NULL, [entityTypeId] INT DEFAULT NULL, [IsActive] BIT DEFAULT NULL, [name] NVARCHAR(MAX) DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."process" (auditevent, auditdate, "desc", "entitytypeid", "isactive", "name", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate") VALUES ($1, now(), $2, $3, $4, $5, $6, $7, $8, $9);
END
$$
GO

CREATE FUNCTION [log].[AuditProcessNode](auditEvent INT, [CustomId] NVARCHAR(MAX) DEFAULT NULL, [desc] NVARCHAR(MAX) DEFAULT NULL, [ExpressionID] UNIQUEIDENTIFIER DEFAULT NULL, [Icon] NVARCHAR(MAX) DEFAULT NULL, [IsHidden] BIT DEFAULT NULL, [KeyId] INT DEFAULT NULL, [name] NVARCHAR(MAX) DEFAULT NULL, [NodeClass] NVARCHAR(MAX) DEFAULT NULL, [ParentId] INT DEFAULT NULL, [ProcessId] INT DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL, [Sequence] INT DEFAULT NULL, [StageId] INT DEFAULT NULL, [StatusId] INT DEFAULT NULL, [tagsAdded] NVARCHAR(MAX) DEFAULT NULL, [tagsRemoved] NVARCHAR(MAX) DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."processnode" (auditevent, auditdate, "customid", "desc", "expressionid", "icon", "ishidden", "keyid", "name", "nodeclass", "parentid", "processid", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate", "sequence", "stageid", "statusid", "tagsadded", "tagsremoved") VALUES ($1, now(), $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19, $20);
END
$$
GO

CREATE FUNCTION [log].[AuditProcessStatus](auditEvent INT, [CustomId] NVARCHAR(MAX) DEFAULT NULL, [desc] NVARCHAR(MAX) DEFAULT NULL, [Icon] NVARCHAR(MAX) DEFAULT NULL, [name] NVARCHAR(MAX) DEFAULT NULL, [ProcessId] INT DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."processstatus" (auditevent, auditdate, "customid", "desc", "icon", "name", "processid", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate") VALUES ($1, now(), $2, $3, $4, $5, $6, $7, $8, $9, $10);
END
$$
GO

CREATE FUNCTION [log].[AuditSelectionList](auditEvent INT, [CustomId] NVARCHAR(MAX) DEFAULT NULL, [DataScale] INT DEFAULT NULL, [DataSize] INT DEFAULT NULL, [DataType] INT DEFAULT NULL, [desc] NVARCHAR(MAX) DEFAULT NULL, [name] NVARCHAR(MAX) DEFAULT NULL, [NextIndex] INT DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."selectionlist" (auditevent, auditdate, "customid", "datascale", "datasize", "datatype", "desc", "name", "nextindex", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate") VALUES ($1, now(), $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12);
END
$$
GO

CREATE FUNCTION [log].[AuditSelectionListItem](auditEvent INT, [CustomId] NVARCHAR(MAX) DEFAULT NULL, [desc] NVARCHAR(MAX) DEFAULT NULL, [Icon] NVARCHAR(MAX) DEFAULT NULL, [IsDisabled] BIT DEFAULT NULL, [name] NVARCHAR(MAX) DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL, [Value] NVARCHAR(MAX) DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."selectionlistitem" (auditevent, auditdate, "customid", "desc", "icon", "isdisabled", "name", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate", "value") VALUES ($1, now(), $2, $3, $4, $5, $6, $7, $8, $9, $10, $11);
END
$$
GO

CREATE FUNCTION [log].[AuditVariable](auditEvent INT, [desc] NVARCHAR(MAX) DEFAULT NULL, [name] NVARCHAR(MAX) DEFAULT NULL, [RowChangedBy] NVARCHAR(MAX) DEFAULT NULL, [RowChangedDate] DATETIME DEFAULT NULL, [RowCreatedBy] NVARCHAR(MAX) DEFAULT NULL, [RowCreatedDate] DATETIME DEFAULT NULL, [Type] INT DEFAULT NULL, [Value] NVARCHAR(MAX) DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
	INSERT INTO log."variable" (auditevent, auditdate, "desc", "name", "rowchangedby", "rowchangeddate", "rowcreatedby", "rowcreateddate", "type", "value") VALUES ($1, now(), $2, $3, $4, $5, $6, $7, $8, $9);
END
$$
GO
