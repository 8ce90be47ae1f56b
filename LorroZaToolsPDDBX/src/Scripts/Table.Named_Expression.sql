-- Named expressions over tags (LorroZa.Core.Expressions.NamedExpression), which folders and process decisions use
-- as conditions (Explorer_Folder.ExpressionID).
CREATE TABLE [dbo].[Named_Expression] (
	[ExpressionID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[Name] NVARCHAR(256) NOT NULL UNIQUE,
	[Description] NVARCHAR(MAX) NULL,
	[Text] NVARCHAR(MAX) NULL,
	[CreatedBy] NVARCHAR(256) NULL,
	[CreatedDate] DATETIME NULL,
	[ChangedBy] NVARCHAR(256) NULL,
	[ChangedDate] DATETIME NULL
)
GO
