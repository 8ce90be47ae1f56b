-- File types by extension (LorroZa.Core.Files.FileType; '' for files without one).
CREATE TABLE [dbo].[File_Type] (
	[Extension] NVARCHAR(21) NOT NULL PRIMARY KEY,
	[Name] NVARCHAR(256) NULL,
	[Icon] NVARCHAR(256) NULL,
	[MimeType] NVARCHAR(256) NULL,
	[IsBuiltIn] BIT NOT NULL DEFAULT 0,
	[IsTextFile] BIT NOT NULL DEFAULT 0,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
