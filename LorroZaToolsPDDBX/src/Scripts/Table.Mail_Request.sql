-- The mail queue (LorroZa.Core.Notifications.MailRequest): a request is deleted once sent, kept with its
-- error count and SMTP status while it fails.
CREATE TABLE [dbo].[Mail_Request] (
	[MailRequestID] UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
	[Handler] NVARCHAR(256) NULL,
	[UserID] INT NULL,
	[SendTo] NVARCHAR(MAX) NULL,
	[SendCC] NVARCHAR(MAX) NULL,
	[Subject] NVARCHAR(MAX) NULL,
	[Body] NVARCHAR(MAX) NULL,
	[ErrorCount] INT NOT NULL DEFAULT 0,
	[ErrorDate] DATETIME NULL,
	[ErrorMessage] NVARCHAR(MAX) NULL,
	[SmtpStatus] NVARCHAR(64) NULL,
	[StackTrace] NVARCHAR(MAX) NULL,
	[AttachmentsXML] NVARCHAR(MAX) NULL
)
GO
