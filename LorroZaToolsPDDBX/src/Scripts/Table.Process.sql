-- The processes of an entity type (LorroZa.Core.Processes.Process): their keys, stages and decisions stand in
-- Process_Node, their statuses in Process_Status.
CREATE TABLE [dbo].[Process] (
	[ProcessID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[EntityTypeID] INT NOT NULL REFERENCES [dbo].[Entity_Type] ([EntityTypeID]),
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[IsActive] BIT NOT NULL DEFAULT 1,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
