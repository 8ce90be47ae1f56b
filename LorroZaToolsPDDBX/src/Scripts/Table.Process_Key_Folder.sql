-- The explorer folders that a process key hides (LorroZa.Core.Processes.ProcessKeyFolder).
CREATE TABLE [dbo].[Process_Key_Folder] (
	[KeyFolderID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[KeyID] INT NOT NULL REFERENCES [dbo].[Process_Node] ([NodeID]),
	[FolderID] INT NOT NULL REFERENCES [dbo].[Explorer_Folder] ([FolderID]) ON DELETE CASCADE,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
