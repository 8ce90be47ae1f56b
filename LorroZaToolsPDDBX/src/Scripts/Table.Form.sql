-- The explorer folders' forms (LorroZa.Core.Explorer.Form), one row each whatever the class (FormClass): the
-- extended properties as XML, and the view, canvas document, list extension, default document type or HTML template
-- resource that the class has.
CREATE TABLE [dbo].[Form] (
	[FormID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[FormTypeID] INT NOT NULL REFERENCES [dbo].[Form_Type] ([FormTypeID]),
	[FormClass] NVARCHAR(128) NOT NULL,
	[ExtProperties] NVARCHAR(MAX) NULL,
	[ViewID] INT NULL REFERENCES [dbo].[View] ([ViewID]),
	[DocumentID] UNIQUEIDENTIFIER NULL REFERENCES [dbo].[Canvas_Document] ([DocumentID]) ON DELETE SET NULL,
	[ExtensionID] INT NULL REFERENCES [dbo].[Extension] ([ExtensionID]),
	[DocTypeID] INT NULL REFERENCES [dbo].[Document_Type] ([DocTypeID]),
	[ResourceID] UNIQUEIDENTIFIER NULL REFERENCES [dbo].[Resource] ([ResourceID]) ON DELETE SET NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
