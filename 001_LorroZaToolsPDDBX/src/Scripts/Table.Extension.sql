-- Data extensions (LorroZa.Core.Extensions.Extension), as far as the canvas documents of an extension's list name
-- them (Canvas_Document.ExtensionID; query CanvasDocument.GetDesigner).
CREATE TABLE [dbo].[Extension] (
	[ExtensionID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
	[Name] NVARCHAR(256) NOT NULL
)
GO
