-- Views (LorroZa.Core.Queries.View): a query template with its bounds and design (XML); ViewType a ViewType, SourceID
-- the view that a linked view derives from, OwnerID the user that owns it; entity types name theirs (ViewID).
CREATE TABLE [dbo].[View] (
	[ViewID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[CustomID] NVARCHAR(128) NULL UNIQUE,
	[Name] NVARCHAR(256) NOT NULL,
	[Description] NVARCHAR(MAX) NULL,
	[Category] NVARCHAR(256) NULL,
	[ViewType] INT NOT NULL,
	[TemplateID] INT NOT NULL REFERENCES [dbo].[Query_Template] ([TemplateID]),
	[OwnerID] INT NULL REFERENCES [dbo].[Identity] ([IdentityID]),
	[SourceID] INT NULL REFERENCES [dbo].[View] ([ViewID]),
	[FormID] INT NULL,
	[IsPublic] BIT NOT NULL DEFAULT 0,
	[IsShortcut] BIT NOT NULL DEFAULT 0,
	[IsExported] BIT NOT NULL DEFAULT 0,
	[IsHidden] BIT NOT NULL DEFAULT 0,
	[IsInsight] BIT NOT NULL DEFAULT 0,
	[Bounds] NVARCHAR(MAX) NULL,
	[Design] NVARCHAR(MAX) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
