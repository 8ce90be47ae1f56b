-- Scheduled jobs (LorroZa.Core.Jobs.Job): a rule script run as a user on a schedule. Status is
-- LorroZa.Services.Jobs.JobStatus, Recurrence LorroZa.Services.Jobs.Recurrence, Days its Weekdays flags.
CREATE TABLE [dbo].[Job] (
	[JobID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[RunAs] NVARCHAR(256) NULL,
	[NotifyOnError] NVARCHAR(256) NULL,
	[NotifyOnSuccess] NVARCHAR(256) NULL,
	[ScriptID] UNIQUEIDENTIFIER NULL,
	[LastRunAt] DATETIME NULL,
	[NextRunAt] DATETIME NULL,
	[Status] INT NOT NULL DEFAULT 0,
	[Message] NVARCHAR(MAX) NULL,
	[Paused] BIT NOT NULL DEFAULT 0,
	[StartAt] DATETIME NULL,
	[EndAt] DATETIME NULL,
	[Summary] NVARCHAR(512) NULL,
	[Recurrence] INT NOT NULL DEFAULT 0,
	[Year] INT NULL,
	[Month] INT NULL,
	[Day] INT NULL,
	[Hour] INT NULL,
	[Minute] INT NOT NULL DEFAULT 0,
	[Days] INT NULL,
	[Increment] INT NULL,
	[Expression] NVARCHAR(256) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
