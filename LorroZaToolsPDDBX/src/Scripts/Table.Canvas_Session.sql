-- A designer's open session on a canvas document (LorroZa.Core.Canvas.CanvasSession): the XML of the elements
-- made while designing, destroyed when the design is saved or closed.
CREATE TABLE [dbo].[Canvas_Session] (
	[SessionID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[DocumentID] UNIQUEIDENTIFIER NOT NULL,
	[Elements] NVARCHAR(MAX) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
