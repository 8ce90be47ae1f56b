-- Selection lists (LorroZa.Core.Extensions.SelectionList) and their items (SelectionListItem). An item's
-- ItemIndex is its bit in the multi-select columns of the list (BINARY, one bit per index); Sequence its place in
-- the list. Single-select columns hold a ListItemID.
CREATE TABLE [dbo].[Selection_List] (
	[ListID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[CustomID] NVARCHAR(128) NULL UNIQUE,
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[DataType] INT NOT NULL DEFAULT 0,
	[DataSize] INT NOT NULL DEFAULT 0,
	[DataScale] INT NOT NULL DEFAULT 0,
	[NextIndex] INT NOT NULL DEFAULT 0,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
CREATE TABLE [dbo].[Selection_List_Item] (
	[ListItemID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[ListID] INT NULL REFERENCES [dbo].[Selection_List] ([ListID]),
	[Sequence] INT NULL,
	[ItemIndex] INT NOT NULL DEFAULT 0,
	[CustomID] NVARCHAR(128) NULL,
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[Value] NVARCHAR(250) NULL,
	[Icon] NVARCHAR(256) NULL,
	[IsDisabled] BIT NOT NULL DEFAULT 0,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL,
	UNIQUE ([ListID], [CustomID])
)
GO
