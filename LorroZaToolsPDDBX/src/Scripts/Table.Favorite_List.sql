-- The users' lists of favourite entities (LorroZa.Core.Personalization.FavoriteList) and their items; an item whose
-- entity is gone is removed by FavoriteList.Clean.
CREATE TABLE [dbo].[Favorite_List] (
	[ListID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Name] NVARCHAR(256) NOT NULL,
	[OwnerID] INT NOT NULL REFERENCES [dbo].[Identity] ([IdentityID]) ON DELETE CASCADE,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
CREATE TABLE [dbo].[Favorite_List_Item] (
	[ItemID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[ListID] INT NOT NULL REFERENCES [dbo].[Favorite_List] ([ListID]) ON DELETE CASCADE,
	[EntityID] INT NOT NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
