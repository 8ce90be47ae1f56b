-- The licences the installation holds, one a product (LorroZa.Core.Licensing.LicenseData). Status is
-- Sydatra.Core.Licensing.LicenseStatus; Content holds the licence document.
CREATE TABLE [dbo].[License_Data] (
	[ProductID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[ProductName] NVARCHAR(256) NULL,
	[Issued] DATETIME NULL,
	[Expiration] DATETIME NULL,
	[Status] INT NOT NULL DEFAULT 0,
	[Message] NVARCHAR(MAX) NULL,
	[Content] VARBINARY(MAX) NULL
)
GO
