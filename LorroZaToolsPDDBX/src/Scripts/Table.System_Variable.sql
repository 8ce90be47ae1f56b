-- System variables (LorroZa.Core.Variables.SystemVariable): Type is LorroZa.Services.Variables.VariableType;
-- PreviousValue is the value before the last change, for the variable's edit event.
CREATE TABLE [dbo].[System_Variable] (
	[VariableID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[Name] NVARCHAR(256) NOT NULL UNIQUE,
	[Description] NVARCHAR(MAX) NULL,
	[Type] INT NOT NULL,
	[CurrentValue] NVARCHAR(MAX) NULL,
	[PreviousValue] NVARCHAR(MAX) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
