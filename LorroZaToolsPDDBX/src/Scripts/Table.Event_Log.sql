-- The application's event log (LorroZa.Core.Events.EventLogEntry). Level is LorroZa.Services.Events.EventLevel.
CREATE TABLE [dbo].[Event_Log] (
	[EventLogID] BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[EventDate] DATETIME NOT NULL,
	[Level] INT NOT NULL DEFAULT 0,
	[Category] NVARCHAR(256) NULL,
	[Message] NVARCHAR(MAX) NULL,
	[Details] NVARCHAR(MAX) NULL,
	[URL] NVARCHAR(2048) NULL,
	[UserAgent] NVARCHAR(MAX) NULL,
	[UserName] NVARCHAR(256) NULL
)
GO
