-- The statuses of a process (LorroZa.Core.Processes.ProcessStatus).
CREATE TABLE [dbo].[Process_Status] (
	[StatusID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[CustomID] NVARCHAR(128) NULL,
	[ProcessID] INT NOT NULL REFERENCES [dbo].[Process] ([ProcessID]),
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[Icon] NVARCHAR(256) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
