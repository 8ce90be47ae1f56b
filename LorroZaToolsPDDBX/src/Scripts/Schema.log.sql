-- The audit trail (Sydatra.Data.Audit.AuditEngine, while setting sys.audit.enabled is on): after each insert,
-- update and delete of an Auditable class, AuditEngine runs [log].[Audit<Class>] (or the name its Auditable
-- attribute gives) with @auditEvent (1 insert, 2 update, 3 delete) and one parameter per Auditable property;
-- the procedure writes one row, those values with the event and its date, to its table in this schema: the rule
-- scripts' to [log].[Rule_Script], the others' to the table named as the procedure less "Audit".
CREATE SCHEMA [log]
GO
-- The audit rows of the rule scripts ([log].[AuditRuleScript]): the script as it stood after each change,
-- read back by the named queries RuleScript.GetAuditCount, GetAuditEvents and GetAuditContent and by the
-- built-in view RuleScriptHistory.
CREATE TABLE [log].[Rule_Script] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[ScriptID] UNIQUEIDENTIFIER NULL,
	[Name] NVARCHAR(256) NULL,
	[Description] NVARCHAR(MAX) NULL,
	[Category] NVARCHAR(256) NULL,
	[IsBuiltIn] BIT NULL,
	[IsHidden] BIT NULL,
	[Sequence1] INT NULL,
	[Sequence2] INT NULL,
	[Tags] NVARCHAR(MAX) NULL,
	[Content] VARBINARY(MAX) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
CREATE INDEX [IX_Rule_Script_ScriptID] ON [log].[Rule_Script] ([ScriptID])
GO

CREATE TABLE [log].[ACE] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[AclId] INT NULL,
	[Allowed] INT NULL,
	[Denied] INT NULL,
	[IdentityId] INT NULL,
	[ReadAllowed] INT NULL,
	[ReadDenied] INT NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL
)
GO

CREATE TABLE [log].[ACL] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL
)
GO

CREATE TABLE [log].[DocumentType] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[CanvasID] UNIQUEIDENTIFIER NULL,
	[Category] NVARCHAR(MAX) NULL,
	[CustomId] NVARCHAR(MAX) NULL,
	[desc] NVARCHAR(MAX) NULL,
	[IsAssignable] BIT NULL,
	[IsDefault] BIT NULL,
	[name] NVARCHAR(MAX) NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL
)
GO

CREATE TABLE [log].[Entity] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[aclID] INT NULL,
	[desc] NVARCHAR(MAX) NULL,
	[entityTypeID] INT NULL,
	[Icon] NVARCHAR(MAX) NULL,
	[Name] NVARCHAR(MAX) NULL,
	[ParentID] INT NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL,
	[Status] INT NULL,
	[tags] NVARCHAR(MAX) NULL
)
GO

CREATE TABLE [log].[EntityProcess] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[EntityId] INT NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL,
	[StageId] INT NULL,
	[StatusId] INT NULL
)
GO

CREATE TABLE [log].[EntityType] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[aclID] INT NULL,
	[CreateCanvasID] UNIQUEIDENTIFIER NULL,
	[CreatorAllowed] INT NULL,
	[CreatorDenied] INT NULL,
	[CustomId] NVARCHAR(MAX) NULL,
	[desc] NVARCHAR(MAX) NULL,
	[docTypeID] INT NULL,
	[Icon] NVARCHAR(MAX) NULL,
	[IsBuiltIn] BIT NULL,
	[IsExplorable] BIT NULL,
	[IsParentSecurityCopied] BIT NULL,
	[IsRoot] BIT NULL,
	[IsSecurable] BIT NULL,
	[IsShortcut] BIT NULL,
	[Name] NVARCHAR(MAX) NULL,
	[PropertiesCanvasID] UNIQUEIDENTIFIER NULL,
	[rootFolderID] INT NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL,
	[viewID] INT NULL
)
GO

CREATE TABLE [log].[EntityTypeLink] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[ChildTypeId] INT NULL,
	[ParentTypeId] INT NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL
)
GO

CREATE TABLE [log].[ExplorerFolder] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[CustomID] NVARCHAR(MAX) NULL,
	[desc] NVARCHAR(MAX) NULL,
	[EntityTypeID] INT NULL,
	[ExpressionID] UNIQUEIDENTIFIER NULL,
	[formID] INT NULL,
	[Icon] NVARCHAR(MAX) NULL,
	[IsActive] BIT NULL,
	[IsHidden] BIT NULL,
	[IsTab] BIT NULL,
	[name] NVARCHAR(MAX) NULL,
	[parentID] INT NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL,
	[Sequence] INT NULL
)
GO

CREATE TABLE [log].[Extension] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[CustomId] NVARCHAR(MAX) NULL,
	[desc] NVARCHAR(MAX) NULL,
	[IsListData] BIT NULL,
	[name] NVARCHAR(MAX) NULL,
	[NextIndex] INT NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL,
	[TableName] NVARCHAR(MAX) NULL
)
GO

CREATE TABLE [log].[ExtensionColumn] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[ColumnClass] NVARCHAR(MAX) NULL,
	[ColumnIndex] INT NULL,
	[ColumnName] NVARCHAR(MAX) NULL,
	[ColumnTypeId] INT NULL,
	[CustomId] NVARCHAR(MAX) NULL,
	[DataScale] INT NULL,
	[DataSize] INT NULL,
	[desc] NVARCHAR(MAX) NULL,
	[ExtensionId] INT NULL,
	[Format] NVARCHAR(MAX) NULL,
	[Icon] NVARCHAR(MAX) NULL,
	[IsReadOnly] BIT NULL,
	[IsUnique] BIT NULL,
	[Label] NVARCHAR(MAX) NULL,
	[ListId] INT NULL,
	[MaxConstraint] NVARCHAR(MAX) NULL,
	[MinConstraint] NVARCHAR(MAX) NULL,
	[name] NVARCHAR(MAX) NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL,
	[Tooltip] NVARCHAR(MAX) NULL,
	[viewId] INT NULL
)
GO

CREATE TABLE [log].[File] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[aclID] INT NULL,
	[ContainerId] INT NULL,
	[desc] NVARCHAR(MAX) NULL,
	[docTypeId] INT NULL,
	[entityTypeID] INT NULL,
	[Extension] NVARCHAR(MAX) NULL,
	[FileSize] BIGINT NULL,
	[folderId] INT NULL,
	[Icon] NVARCHAR(MAX) NULL,
	[Name] NVARCHAR(MAX) NULL,
	[ParentID] INT NULL,
	[RepositoryName] NVARCHAR(MAX) NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL,
	[Status] INT NULL,
	[tags] NVARCHAR(MAX) NULL
)
GO

CREATE TABLE [log].[FileContainer] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[RepositoryId] INT NULL,
	[RepositoryName] NVARCHAR(MAX) NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL
)
GO

CREATE TABLE [log].[FileRepository] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[desc] NVARCHAR(MAX) NULL,
	[FilesPerContainer] INT NULL,
	[name] NVARCHAR(MAX) NULL,
	[RecoveryAge] INT NULL,
	[RootPath] NVARCHAR(MAX) NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL
)
GO

CREATE TABLE [log].[FileType] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[Extension] NVARCHAR(MAX) NULL,
	[Icon] NVARCHAR(MAX) NULL,
	[IsBuiltIn] BIT NULL,
	[IsTextFile] BIT NULL,
	[MimeType] NVARCHAR(MAX) NULL,
	[Name] NVARCHAR(MAX) NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL
)
GO

CREATE TABLE [log].[Form] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[docTypeID] INT NULL,
	[DocumentId] UNIQUEIDENTIFIER NULL,
	[ExtensionID] INT NULL,
	[extProps] NVARCHAR(MAX) NULL,
	[FormClass] NVARCHAR(MAX) NULL,
	[formTypeId] INT NULL,
	[resourceId] UNIQUEIDENTIFIER NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL,
	[viewID] INT NULL
)
GO

CREATE TABLE [log].[GroupMember] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[GroupId] INT NULL,
	[MemberId] INT NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL
)
GO

CREATE TABLE [log].[Identity] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[Department] NVARCHAR(MAX) NULL,
	[desc] NVARCHAR(MAX) NULL,
	[Email] NVARCHAR(MAX) NULL,
	[FirstName] NVARCHAR(MAX) NULL,
	[FullName] NVARCHAR(MAX) NULL,
	[IdentityClass] NVARCHAR(MAX) NULL,
	[IdentityType] INT NULL,
	[IsApproved] BIT NULL,
	[IsDisabled] BIT NULL,
	[IsLocked] BIT NULL,
	[IsPasswordChangeRequired] BIT NULL,
	[IsVerified] BIT NULL,
	[LastLogin] DATETIME NULL,
	[LastName] NVARCHAR(MAX) NULL,
	[LastSync] DATETIME NULL,
	[LicenseType] INT NULL,
	[name] NVARCHAR(MAX) NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL,
	[Title] NVARCHAR(MAX) NULL
)
GO

CREATE TABLE [log].[Process] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[desc] NVARCHAR(MAX) NULL,
	[entityTypeId] INT NULL,
	[IsActive] BIT NULL,
	[name] NVARCHAR(MAX) NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL
)
GO

CREATE TABLE [log].[ProcessNode] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[CustomId] NVARCHAR(MAX) NULL,
	[desc] NVARCHAR(MAX) NULL,
	[ExpressionID] UNIQUEIDENTIFIER NULL,
	[Icon] NVARCHAR(MAX) NULL,
	[IsHidden] BIT NULL,
	[KeyId] INT NULL,
	[name] NVARCHAR(MAX) NULL,
	[NodeClass] NVARCHAR(MAX) NULL,
	[ParentId] INT NULL,
	[ProcessId] INT NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL,
	[Sequence] INT NULL,
	[StageId] INT NULL,
	[StatusId] INT NULL,
	[tagsAdded] NVARCHAR(MAX) NULL,
	[tagsRemoved] NVARCHAR(MAX) NULL
)
GO

CREATE TABLE [log].[ProcessStatus] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[CustomId] NVARCHAR(MAX) NULL,
	[desc] NVARCHAR(MAX) NULL,
	[Icon] NVARCHAR(MAX) NULL,
	[name] NVARCHAR(MAX) NULL,
	[ProcessId] INT NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL
)
GO

CREATE TABLE [log].[SelectionList] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[CustomId] NVARCHAR(MAX) NULL,
	[DataScale] INT NULL,
	[DataSize] INT NULL,
	[DataType] INT NULL,
	[desc] NVARCHAR(MAX) NULL,
	[name] NVARCHAR(MAX) NULL,
	[NextIndex] INT NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL
)
GO

CREATE TABLE [log].[SelectionListItem] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[CustomId] NVARCHAR(MAX) NULL,
	[desc] NVARCHAR(MAX) NULL,
	[Icon] NVARCHAR(MAX) NULL,
	[IsDisabled] BIT NULL,
	[name] NVARCHAR(MAX) NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL,
	[Value] NVARCHAR(MAX) NULL
)
GO

CREATE TABLE [log].[Variable] (
	[AuditID] BIGINT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
	[AuditEvent] INT NOT NULL,
	[AuditDate] DATETIME NOT NULL,
	[desc] NVARCHAR(MAX) NULL,
	[name] NVARCHAR(MAX) NULL,
	[RowChangedBy] NVARCHAR(MAX) NULL,
	[RowChangedDate] DATETIME NULL,
	[RowCreatedBy] NVARCHAR(MAX) NULL,
	[RowCreatedDate] DATETIME NULL,
	[Type] INT NULL,
	[Value] NVARCHAR(MAX) NULL
)
GO
