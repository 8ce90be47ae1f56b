-- The kinds of extension column (LorroZa.Core.Extensions.ExtensionColumnType): ClassName is the column class that
-- CreateColumn makes (assembly-qualified), Sequence their order in lists. The rows are seeded in Data.sql.
CREATE TABLE [dbo].[Extension_Column_Type] (
	[ColumnTypeID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[CustomID] NVARCHAR(128) NOT NULL UNIQUE,
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[Icon] NVARCHAR(256) NULL,
	[ClassName] NVARCHAR(512) NOT NULL,
	[Sequence] INT NOT NULL DEFAULT 0
)
GO
