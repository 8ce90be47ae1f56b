-- The entries of an ACL (LorroZa.Core.Security.ACE): permission bits allowed and denied to one identity;
-- ReadAllowed and ReadDenied hold their read bit for the row security of the entity queries.
CREATE TABLE [dbo].[ACE] (
	[AceID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[AclID] INT NOT NULL REFERENCES [dbo].[ACL] ([AclID]) ON DELETE CASCADE,
	[IdentityID] INT NOT NULL REFERENCES [dbo].[Identity] ([IdentityID]),
	[Allowed] INT NOT NULL DEFAULT 0,
	[Denied] INT NOT NULL DEFAULT 0,
	[ReadAllowed] INT NOT NULL DEFAULT 0,
	[ReadDenied] INT NOT NULL DEFAULT 0,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL,
	UNIQUE ([AclID], [IdentityID])
)
GO
