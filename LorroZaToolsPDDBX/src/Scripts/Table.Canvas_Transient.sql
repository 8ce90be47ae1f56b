-- A user's draft of a canvas document's content (LorroZa.Core.Canvas.CanvasTransient).
CREATE TABLE [dbo].[Canvas_Transient] (
	[TransientID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[DocumentID] UNIQUEIDENTIFIER NOT NULL REFERENCES [dbo].[Canvas_Document] ([DocumentID]) ON DELETE CASCADE,
	[OwnerID] INT NOT NULL REFERENCES [dbo].[Identity] ([IdentityID]) ON DELETE CASCADE,
	[Content] NVARCHAR(MAX) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL,
	UNIQUE ([DocumentID], [OwnerID])
)
GO
