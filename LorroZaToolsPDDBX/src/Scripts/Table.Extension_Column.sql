-- The columns of the extensions (LorroZa.Core.Extensions.ExtensionColumn and its kinds, told apart by ColumnClass):
-- each one is a column of its extension's table, named ColumnName, else Col_<ColumnIndex>. The kinds' own
-- settings: Icon and Label (BooleanColumn), MinConstraint, MaxConstraint and Format (the numbers, dates and
-- strings), DataSize and DataScale (DecimalColumn), ListID (the list columns), ViewID (the entity and user columns).
CREATE TABLE [dbo].[Extension_Column] (
	[ColumnID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[ExtensionID] INT NOT NULL REFERENCES [dbo].[Extension] ([ExtensionID]),
	[ColumnTypeID] INT NOT NULL REFERENCES [dbo].[Extension_Column_Type] ([ColumnTypeID]),
	[ColumnClass] NVARCHAR(64) NOT NULL,
	[ColumnIndex] INT NOT NULL DEFAULT 0,
	[ColumnName] NVARCHAR(128) NULL,
	[CustomID] NVARCHAR(128) NULL,
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[Tooltip] NVARCHAR(MAX) NULL,
	[IsUnique] BIT NOT NULL DEFAULT 0,
	[IsReadOnly] BIT NOT NULL DEFAULT 0,
	[Icon] NVARCHAR(256) NULL,
	[Label] NVARCHAR(256) NULL,
	[MinConstraint] NVARCHAR(256) NULL,
	[MaxConstraint] NVARCHAR(256) NULL,
	[Format] NVARCHAR(256) NULL,
	[DataSize] INT NULL,
	[DataScale] INT NULL,
	[ListID] INT NULL REFERENCES [dbo].[Selection_List] ([ListID]),
	[ViewID] INT NULL REFERENCES [dbo].[View] ([ViewID]),
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL,
	UNIQUE ([ExtensionID], [CustomID])
)
GO
