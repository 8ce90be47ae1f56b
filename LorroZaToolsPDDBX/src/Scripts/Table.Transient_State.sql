-- Unsaved list state for one view and one state key (LorroZa.Core.Queries.TransientState): ViewStateID is the
-- state key (ViewStateMask patterns match it), StateType a LorroZa.Core.Canvas.CanvasStateType, Bounds and
-- Design XML.
CREATE TABLE [dbo].[Transient_State] (
	[StateID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[ViewID] INT NOT NULL,
	[ViewStateID] VARCHAR(256) NOT NULL,
	[StateType] INT NOT NULL DEFAULT 1,
	[PageIndex] INT NOT NULL DEFAULT 0,
	[Bounds] NVARCHAR(MAX) NULL,
	[Design] NVARCHAR(MAX) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL,
	UNIQUE ([ViewID], [ViewStateID])
)
GO
