-- A user's working sets (LorroZa.Core.Personalization.WorkingSet): the quick-access and recent-items lists, one row
-- a user and Key, the items as XML.
CREATE TABLE [dbo].[Working_Set] (
	[WorkingSetID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[UserID] INT NOT NULL REFERENCES [dbo].[Identity] ([IdentityID]) ON DELETE CASCADE,
	[Key] NVARCHAR(128) NOT NULL,
	[ItemsXML] NVARCHAR(MAX) NULL,
	UNIQUE ([UserID], [Key])
)
GO
