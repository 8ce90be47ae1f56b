-- Canvas documents (LorroZa.Core.Canvas.CanvasDocument): the content is the XML of its elements, variables and
-- script; References what the content refers to.
CREATE TABLE [dbo].[Canvas_Document] (
	[DocumentID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[CanvasType] INT NOT NULL,
	[IsSystem] BIT NOT NULL DEFAULT 0,
	[ExtensionID] INT NULL,
	[References] NVARCHAR(MAX) NULL,
	[Content] NVARCHAR(MAX) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
