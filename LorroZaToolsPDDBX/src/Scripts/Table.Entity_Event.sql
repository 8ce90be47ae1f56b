-- The history of each entity (LorroZa.Core.Events.EntityEvent), numbered by EventIndex; a process event
-- (EntityProcessEvent) also names the process key, stage, status and decision (KeyID set).
CREATE TABLE [dbo].[Entity_Event] (
	[EventID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[EntityID] INT NOT NULL,
	[EventIndex] INT NOT NULL,
	[Category] NVARCHAR(128) NULL,
	[Action] NVARCHAR(256) NULL,
	[Message] NVARCHAR(MAX) NULL,
	[Duration] BIGINT NULL,
	[DurationTotal] BIGINT NULL,
	[InitialDate] DATETIME NOT NULL,
	[IsFirst] BIT NOT NULL DEFAULT 0,
	[IsLast] BIT NOT NULL DEFAULT 0,
	[KeyID] INT NULL,
	[KeyIcon] NVARCHAR(256) NULL,
	[KeyName] NVARCHAR(256) NULL,
	[StageID] INT NULL,
	[StageIcon] NVARCHAR(256) NULL,
	[StageName] NVARCHAR(256) NULL,
	[StatusID] INT NULL,
	[StatusIcon] NVARCHAR(256) NULL,
	[StatusName] NVARCHAR(256) NULL,
	[DecisionID] INT NULL,
	[DecisionName] NVARCHAR(256) NULL,
	[ProcessDuration] BIGINT NULL,
	[ProcessDurationTotal] BIGINT NULL,
	[ProcessInitialDate] DATETIME NULL,
	[ProcessFirst] BIT NULL,
	[ProcessLast] BIT NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NOT NULL
)
GO
CREATE INDEX [IX_Entity_Event_EntityID] ON [dbo].[Entity_Event] ([EntityID], [EventIndex])
GO
