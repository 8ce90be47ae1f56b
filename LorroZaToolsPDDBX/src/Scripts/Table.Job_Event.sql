-- The runs of a job (LorroZa.Core.Jobs.JobEvent). Status is LorroZa.Services.Jobs.JobEventStatus;
-- Alerts and Errors hold the rules' messages, one a line.
CREATE TABLE [dbo].[Job_Event] (
	[EventID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[JobID] UNIQUEIDENTIFIER NOT NULL REFERENCES [dbo].[Job] ([JobID]) ON DELETE CASCADE,
	[InitiatedBy] NVARCHAR(256) NULL,
	[RunAs] NVARCHAR(256) NULL,
	[DateStarted] DATETIME NOT NULL,
	[DateCompleted] DATETIME NULL,
	[Status] INT NOT NULL DEFAULT 0,
	[Message] NVARCHAR(MAX) NULL,
	[Details] NVARCHAR(MAX) NULL,
	[NotificationDetails] NVARCHAR(MAX) NULL,
	[Alerts] NVARCHAR(MAX) NULL,
	[Errors] NVARCHAR(MAX) NULL
)
GO
