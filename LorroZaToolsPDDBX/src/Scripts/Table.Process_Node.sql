-- The tree of a process (LorroZa.Core.Processes.ProcessNode): keys under the process, stages under a key,
-- decisions under a stage (NodeClass), ordered by Sequence among their siblings; KeyID is the key above the node.
-- A decision's own settings stand in Process_Decision.
CREATE TABLE [dbo].[Process_Node] (
	[NodeID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[CustomID] NVARCHAR(128) NULL,
	[NodeClass] NVARCHAR(32) NOT NULL,
	[ProcessID] INT NOT NULL REFERENCES [dbo].[Process] ([ProcessID]),
	[ParentID] INT NULL REFERENCES [dbo].[Process_Node] ([NodeID]),
	[KeyID] INT NULL,
	[Sequence] INT NOT NULL DEFAULT 0,
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[Icon] NVARCHAR(256) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
CREATE INDEX [IX_Process_Node_ProcessID] ON [dbo].[Process_Node] ([ProcessID], [ParentID])
GO
