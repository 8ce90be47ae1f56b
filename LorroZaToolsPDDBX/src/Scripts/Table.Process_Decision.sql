-- A process decision's own settings (LorroZa.Core.Processes.ProcessDecision, a node of a process): the stage and
-- status it sets, the named expression that must hold for it (ExpressionID), and the tags it adds and removes.
CREATE TABLE [dbo].[Process_Decision] (
	[NodeID] INT NOT NULL PRIMARY KEY,
	[StageID] INT NULL,
	[StatusID] INT NULL,
	[ExpressionID] UNIQUEIDENTIFIER NULL REFERENCES [dbo].[Named_Expression] ([ExpressionID]),
	[IsHidden] BIT NOT NULL DEFAULT 0,
	[TagsAdded] NVARCHAR(MAX) NULL,
	[TagsRemoved] NVARCHAR(MAX) NULL
)
GO
