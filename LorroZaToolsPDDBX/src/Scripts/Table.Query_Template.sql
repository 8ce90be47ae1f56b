-- Query templates (LorroZa.Core.Queries.QueryTemplate): FileName names the query palette that the template's
-- views run; the entity template has the CustomID 'entity'.
CREATE TABLE [dbo].[Query_Template] (
	[TemplateID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[CustomID] NVARCHAR(128) NULL UNIQUE,
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[FileName] NVARCHAR(256) NULL,
	[IsCreatable] BIT NOT NULL DEFAULT 0,
	[IsFileBased] BIT NOT NULL DEFAULT 0,
	[IsBuiltIn] BIT NOT NULL DEFAULT 0,
	[IsExportable] BIT NOT NULL DEFAULT 0,
	[Sequence] INT NOT NULL DEFAULT 999,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
