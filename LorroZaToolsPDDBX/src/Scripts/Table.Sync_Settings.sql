-- A directory domain's synchronisation settings (LorroZa.Core.Security.SyncSettings), one row a domain; the
-- password is kept encrypted (PasswordX).
CREATE TABLE [dbo].[Sync_Settings] (
	[SettingsID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[DomainName] NVARCHAR(256) NOT NULL UNIQUE,
	[BaseDN] NVARCHAR(1024) NULL,
	[IsEnabled] BIT NOT NULL DEFAULT 1,
	[HostName] NVARCHAR(256) NULL,
	[HostPort] INT NULL,
	[Username] NVARCHAR(256) NULL,
	[Password] NVARCHAR(MAX) NULL,
	[GroupFilter] NVARCHAR(1024) NULL,
	[GroupDescription] NVARCHAR(128) NULL,
	[GroupMember] NVARCHAR(128) NULL,
	[GroupMemberAdd] BIT NOT NULL DEFAULT 0,
	[GroupMemberApprove] BIT NOT NULL DEFAULT 0,
	[UserFilter] NVARCHAR(1024) NULL,
	[UserAccount] NVARCHAR(128) NULL,
	[UserDescription] NVARCHAR(128) NULL,
	[UserEmail] NVARCHAR(128) NULL,
	[UserFirstName] NVARCHAR(128) NULL,
	[UserLastName] NVARCHAR(128) NULL,
	[UserTitle] NVARCHAR(128) NULL,
	[UserDepartment] NVARCHAR(128) NULL,
	[UserSyncAtLogin] BIT NOT NULL DEFAULT 0,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
