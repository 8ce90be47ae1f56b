-- The users of a group (LorroZa.Core.Security.GroupMember).
CREATE TABLE [dbo].[Group_Member] (
	[GroupMemberID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[GroupId] INT NOT NULL REFERENCES [dbo].[Identity] ([IdentityID]) ON DELETE CASCADE,
	[MemberId] INT NOT NULL REFERENCES [dbo].[Identity] ([IdentityID]),
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL,
	UNIQUE ([GroupId], [MemberId])
)
GO
