-- The kinds of explorer forms (LorroZa.Core.Explorer.FormType), by CustomID: the form class each one builds
-- (FormClassName), the client view and the explorer content class that show it. The rows come from Data.sql.
CREATE TABLE [dbo].[Form_Type] (
	[FormTypeID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[CustomID] NVARCHAR(128) NOT NULL UNIQUE,
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[Icon] NVARCHAR(256) NULL,
	[Sequence] INT NOT NULL DEFAULT 0,
	[FormClassName] NVARCHAR(512) NOT NULL,
	[ViewURL] NVARCHAR(512) NULL,
	[ModelClassName] NVARCHAR(512) NULL
)
GO
