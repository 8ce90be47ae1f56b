-- Report templates (LorroZa.Core.Reports.ReportTemplate): a template file kept as a Blob, or for rule reports the
-- rule script that makes the report; ReportType is LorroZa.Services.Reports.ReportType, EntityTypeID the entity
-- type whose report it is.
CREATE TABLE [dbo].[Report_Template] (
	[ReportID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[EntityTypeID] INT NULL REFERENCES [dbo].[Entity_Type] ([EntityTypeID]),
	[IsEnabled] BIT NOT NULL DEFAULT 0,
	[IsThemed] BIT NOT NULL DEFAULT 0,
	[ReportType] INT NOT NULL DEFAULT 0,
	[ScriptID] UNIQUEIDENTIFIER NULL REFERENCES [dbo].[Rule_Script] ([ScriptID]),
	[TemplateName] NVARCHAR(256) NULL,
	[BlobID] UNIQUEIDENTIFIER NULL REFERENCES [dbo].[Blob] ([BlobID]),
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
