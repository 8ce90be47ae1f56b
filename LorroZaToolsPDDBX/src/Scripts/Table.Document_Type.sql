-- Document types (LorroZa.Core.Files.DocumentType), each with its own canvas; one is the default.
CREATE TABLE [dbo].[Document_Type] (
	[DocTypeID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[CustomID] NVARCHAR(128) NULL,
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[Category] NVARCHAR(256) NULL,
	[CanvasID] UNIQUEIDENTIFIER NULL REFERENCES [dbo].[Canvas_Document] ([DocumentID]),
	[IsAssignable] BIT NOT NULL DEFAULT 0,
	[IsDefault] BIT NOT NULL DEFAULT 0,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
