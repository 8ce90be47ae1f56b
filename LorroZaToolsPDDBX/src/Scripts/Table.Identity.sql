-- Users and groups (LorroZa.Core.Security.Identity): IdentityType 0 is a user, 1 a group, 2 to 4 the built-in
-- groups Everyone, Administrators and System Administrators.
CREATE TABLE [dbo].[Identity] (
	[IdentityID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[IdentityType] INT NOT NULL,
	[Name] NVARCHAR(256) NOT NULL UNIQUE,
	[Description] NVARCHAR(MAX) NULL,
	[LastSync] DATETIME NULL,
	[Email] NVARCHAR(256) NULL,
	[FirstName] NVARCHAR(128) NULL,
	[LastName] NVARCHAR(128) NULL,
	[Title] NVARCHAR(128) NULL,
	[Department] NVARCHAR(128) NULL,
	[Data] NVARCHAR(MAX) NULL,
	[IsDisabled] BIT NOT NULL DEFAULT 0,
	[IsLocked] BIT NOT NULL DEFAULT 0,
	[IsApproved] BIT NOT NULL DEFAULT 1,
	[IsVerified] BIT NOT NULL DEFAULT 1,
	[IsPasswordChangeRequired] BIT NOT NULL DEFAULT 0,
	[LastLogin] DATETIME NULL,
	[LicenseType] INT NOT NULL DEFAULT 0,
	[PreferencesXML] NVARCHAR(MAX) NULL,
	[PropertiesXML] NVARCHAR(MAX) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
