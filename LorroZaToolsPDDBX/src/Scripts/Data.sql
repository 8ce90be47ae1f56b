-- The rows a new database needs, run by an install and again by every upgrade: rows already there are kept.
-- INFO: Seeding system settings, built-in groups and the administrator ...

-- System settings. DataType: 0 internal, 1 string, 2 integer, 3 boolean, 4 markup (stored base64), 5 object (XML).
-- The two unnamed settings hold the keys that Crypto.Init makes on the server's first start; database.version is set
-- by PDDBX when the install or upgrade is done. The security mails' bodies (markup, base64) name the tags that their
-- handlers set.
-- The licence and statistics servers are this machine's (their stand-in refuses), and so is the mail server (an SMTP
-- server on 127.0.0.1:2525 that the start runs); the work directory and the file
-- repository's root (below) are folders under /tmp/lorroza, which the start makes.
INSERT INTO [dbo].[System_Setting] ([SettingId], [Category], [Name], [DataType], [DefaultValue], [IsHidden], [IsMarkup], [IsXML], [CreatedBy], [CreatedDate])
SELECT v.[SettingId], v.[Category], v.[Name], v.[DataType], v.[DefaultValue], v.[IsHidden],
	CASE WHEN v.[DataType] = 4 THEN 1 ELSE 0 END, CASE WHEN v.[DataType] = 5 THEN 1 ELSE 0 END, 'system', GETDATE()
FROM (VALUES
	('database.version', 'System', 'Database Version', 0, '6.2.0.76', 1),
	('5B4EF448-5602-45B1-9873-FF4CECB50167', 'System', NULL, 0, NULL, 1),
	('2D1211E9-B4A3-45F9-A573-50B96D59340E', 'System', NULL, 0, NULL, 1),
	('sys.application.id', 'System', 'Application ID', 0, NULL, 1),
	('sys.application.name', 'System', 'Application Name', 1, 'LorroZa', 0),
	('sys.application.url', 'System', 'Application URL', 1, NULL, 0),
	('sys.application.work.directory', 'System', 'Work Directory', 1, '/tmp/lorroza/work', 0),
	('sys.audit.enabled', 'System', 'Audit Enabled', 3, 'False', 0),
	('sys.flags', 'System', 'Flags', 5, NULL, 1),
	('support.url', 'System', 'Support URL', 1, NULL, 0),
	('security.authentication.mode', 'Security', 'Authentication Mode', 1, 'Local', 0),
	('security.registration.mode', 'Security', 'Registration Mode', 1, 'Disabled', 0),
	('security.password.policy', 'Security', 'Password Policy', 5, NULL, 0),
	('security.password.reset.expiration', 'Security', 'Password Reset Code Expiration (minutes)', 2, '60', 0),
	('security.verification.expiration', 'Security', 'Verification Code Expiration (minutes)', 2, '1440', 0),
	('security.email.domain.whitelist', 'Security', 'E-mail Domain Whitelist', 1, NULL, 0),
	('security.account.approval.email.list', 'Security', 'Account Approval E-mail List', 1, NULL, 0),
	('security.account.approved.message', 'Security', 'Account Approved Message', 4, 'PHA+SGVsbG8gW2Rpc3BsYXktbmFtZV0sPC9wPjxwPllvdXIgYWNjb3VudCBbdXNlci1uYW1lXSBmb3IgW2FwcC1uYW1lXSBpcyBhcHByb3ZlZC4gVmVyaWZ5IHlvdXIgZS1tYWlsIGFkZHJlc3MgZnJvbSB0aGUgbWFpbCBzZW50IHRvIHlvdSwgb3IgYXNrIGZvciBhIG5ldyBvbmUgYXQgPGEgaHJlZj0iW2FjY291bnQtdmVyaWZpY2F0aW9uLXJlc2VuZC11cmxdIj5bYWNjb3VudC12ZXJpZmljYXRpb24tcmVzZW5kLXVybF08L2E+LjwvcD4=', 0),
	('security.account.created.message', 'Security', 'Account Created Message', 4, 'PHA+SGVsbG8gW2Rpc3BsYXktbmFtZV0sPC9wPjxwPkFuIGFjY291bnQgd2FzIGNyZWF0ZWQgZm9yIHlvdSBvbiBbYXBwLW5hbWVdICg8YSBocmVmPSJbYXBwLXVybF0iPlthcHAtdXJsXTwvYT4pOiB1c2VyIG5hbWUgW3VzZXItbmFtZV0sIHBhc3N3b3JkIFtwYXNzd29yZF0uIENoYW5nZSB0aGUgcGFzc3dvcmQgd2hlbiB5b3UgZmlyc3Qgc2lnbiBpbi48L3A+', 0),
	('security.account.registered.message', 'Security', 'Account Registered Message', 4, 'PHA+QSBuZXcgYWNjb3VudCBbdXNlci1uYW1lXSAoW2Rpc3BsYXktbmFtZV0sIFtlbWFpbF0pIHJlZ2lzdGVyZWQgb24gW2FwcC1uYW1lXS4gTWFuYWdlIHVzZXJzIGF0IDxhIGhyZWY9IlttYW5hZ2UtdXNlcnMtdXJsXSI+W21hbmFnZS11c2Vycy11cmxdPC9hPi48L3A+', 0),
	('security.account.requires.approval.message', 'Security', 'Account Requires Approval Message', 4, 'PHA+QSBuZXcgYWNjb3VudCBbdXNlci1uYW1lXSAoW2Rpc3BsYXktbmFtZV0sIFtlbWFpbF0pIHJlZ2lzdGVyZWQgb24gW2FwcC1uYW1lXSBhbmQgd2FpdHMgZm9yIGFwcHJvdmFsLiBBcHByb3ZlIGl0IGF0IDxhIGhyZWY9IlthY2NvdW50LWFwcHJvdmFsLXVybF0iPlthY2NvdW50LWFwcHJvdmFsLXVybF08L2E+LCBvciBtYW5hZ2UgdXNlcnMgYXQgPGEgaHJlZj0iW21hbmFnZS11c2Vycy11cmxdIj5bbWFuYWdlLXVzZXJzLXVybF08L2E+LjwvcD4=', 0),
	('security.email.changed.message', 'Security', 'E-mail Changed Message', 4, 'PHA+SGVsbG8gW2Rpc3BsYXktbmFtZV0sPC9wPjxwPlRoZSBlLW1haWwgYWRkcmVzcyBvZiB5b3VyIGFjY291bnQgW3VzZXItbmFtZV0gb24gW2FwcC1uYW1lXSB3YXMgY2hhbmdlZCBmcm9tIFtvbGQtZW1haWwtYWRkcmVzc10gdG8gW25ldy1lbWFpbC1hZGRyZXNzXS48L3A+', 0),
	('security.password.changed.message', 'Security', 'Password Changed Message', 4, 'PHA+SGVsbG8gW2Rpc3BsYXktbmFtZV0sPC9wPjxwPlRoZSBwYXNzd29yZCBvZiB5b3VyIGFjY291bnQgW3VzZXItbmFtZV0gb24gW2FwcC1uYW1lXSB3YXMgY2hhbmdlZC48L3A+', 0),
	('security.password.reset.message', 'Security', 'Password Reset Message', 4, 'PHA+SGVsbG8gW2Rpc3BsYXktbmFtZV0sPC9wPjxwPlRvIHJlc2V0IHRoZSBwYXNzd29yZCBvZiB5b3VyIGFjY291bnQgW3VzZXItbmFtZV0gb24gW2FwcC1uYW1lXSwgb3BlbiA8YSBocmVmPSJbcGFzc3dvcmQtcmVzZXQtdXJsXSI+W3Bhc3N3b3JkLXJlc2V0LXVybF08L2E+IChjb2RlIFtjb2RlXSkuPC9wPg==', 0),
	('security.password.reset.error.message', 'Security', 'Password Reset Error Message', 4, 'PHA+QSBwYXNzd29yZCByZXNldCB3YXMgYXNrZWQgb24gW2FwcC1uYW1lXSBmb3IgW2VtYWlsXSwgYnV0IG5vIGFjdGl2ZSwgdmVyaWZpZWQgYWNjb3VudCBoYXMgdGhhdCBhZGRyZXNzLjwvcD4=', 0),
	('security.verification.message', 'Security', 'Verification Message', 4, 'PHA+SGVsbG8gW2Rpc3BsYXktbmFtZV0sPC9wPjxwPlRvIHZlcmlmeSB0aGUgZS1tYWlsIGFkZHJlc3Mgb2YgeW91ciBhY2NvdW50IFt1c2VyLW5hbWVdIG9uIFthcHAtbmFtZV0sIG9wZW4gPGEgaHJlZj0iW2FjY291bnQtdmVyaWZpY2F0aW9uLXVybF0iPlthY2NvdW50LXZlcmlmaWNhdGlvbi11cmxdPC9hPiAoY29kZSBbY29kZV0pLjwvcD4=', 0),
	('security.verification.error.message', 'Security', 'Verification Error Message', 4, 'PHA+QSB2ZXJpZmljYXRpb24gd2FzIGFza2VkIG9uIFthcHAtbmFtZV0gZm9yIFtlbWFpbF0sIGJ1dCBubyBhY2NvdW50IHdhaXRzIGZvciB0aGF0IGFkZHJlc3MgdG8gYmUgdmVyaWZpZWQuPC9wPg==', 0),
	('mail.server.settings', 'Mail', 'Mail Server', 5, '<MailServerSettings xmlns="http://schemas.garvira.com/v5.2/Core"><Server>127.0.0.1</Server><Port>2525</Port><UseSSL>false</UseSSL><From>lorroza@localhost</From><Timeout>90</Timeout><MaxRecipients>50</MaxRecipients></MailServerSettings>', 0),
	('mail.notifications.enabled', 'Mail', 'Notifications Enabled', 3, 'False', 0),
	('mail.notifications.whitelist', 'Mail', 'Notifications Whitelist', 1, NULL, 0),
	('core.query.page.size', 'Queries', 'Page Size', 2, '50', 0),
	('core.query.transient.age', 'Queries', 'Transient Age (minutes)', 2, '1440', 0),
	('core.query.export.maxrows', 'Queries', 'Export Maximum Rows', 2, '10000', 0),
	('core.query.cache.absolute.expiration', 'Queries', 'Cache Absolute Expiration', 2, '0', 0),
	('core.query.cache.sliding.expiration', 'Queries', 'Cache Sliding Expiration', 2, '0', 0),
	('chart.max.series', 'Queries', 'Chart Maximum Series', 2, '10', 0),
	('chart.max.series.size', 'Queries', 'Chart Maximum Series Size', 2, '100', 0),
	('chart.query.max.results', 'Queries', 'Chart Maximum Results', 2, '1000', 0),
	('jobs.cron.expressions', 'Jobs', 'Cron Expressions', 5, NULL, 0),
	('jobs.default.run.as', 'Jobs', 'Default Run As', 1, NULL, 0),
	('jobs.notification.error.message', 'Jobs', 'Error Message', 4, NULL, 0),
	('jobs.notification.success.message', 'Jobs', 'Success Message', 4, NULL, 0),
	('licensing.settings', 'Licensing', 'Licensing', 5, '<LicensingSettings xmlns="http://schemas.garvira.com/v5.2/Core"><Enabled>true</Enabled><ServerURL>http://127.0.0.1:8090/site/plugins/elixir/v1</ServerURL><Interval>120</Interval><NotifyInterval>1440</NotifyInterval></LicensingSettings>', 1),
	('licensing.client-id', 'Licensing', 'Client ID', 0, NULL, 1),
	('licensing.instance-id', 'Licensing', 'Instance ID', 0, NULL, 1),
	('licensing.notification.message', 'Licensing', 'Notification Message', 4, NULL, 0),
	('statistics.settings', 'System', 'Statistics', 5, '<StatisticsSettings xmlns="http://schemas.garvira.com/v5.2/Core"><Enabled>true</Enabled><ServerURL>http://127.0.0.1:8090/site/plugins/elixir/v1</ServerURL><Interval>1440</Interval></StatisticsSettings>', 1),
	('maintenance.mode.settings', 'System', 'Maintenance Mode', 5, NULL, 0),
	('theme.branding.colors', 'Web', 'Branding Colors', 0, NULL, 1),
	('theme.custom.colors', 'Web', 'Custom Colors', 0, NULL, 1),
	('web.ui.framework.theme', 'Web', 'Framework Theme', 5, NULL, 0),
	('web.ui.login.theme', 'Web', 'Login Theme', 5, NULL, 0),
	('web.ui.form.home.markup', 'Web', 'Home Markup', 4, NULL, 0),
	('web.ui.form.home.url', 'Web', 'Home URL', 1, NULL, 0),
	('web.ui.framework.toolbar.entity.adminonly', 'Web', 'Entity Toolbar For Administrators Only', 3, 'False', 0),
	('web.ui.global.search.entity.type.filters', 'Web', 'Global Search Entity Types', 1, NULL, 0),
	('user.history.lastviewed.entity.maxcount', 'Web', 'Recent Entities', 2, '10', 0),
	('user.history.lastviewed.query.maxcount', 'Web', 'Recent Queries', 2, '10', 0)
) AS v ([SettingId], [Category], [Name], [DataType], [DefaultValue], [IsHidden])
WHERE NOT EXISTS (SELECT 1 FROM [dbo].[System_Setting] s WHERE s.[SettingId] = v.[SettingId])
GO

-- The editors of the settings that the Manage area edits as text, a whole number or a choice from a list (031's
-- Settings: SettingArbiter loads the setting as its Model, whose feature reads UiSettings as its editor). Given where a
-- setting has none, so that an upgraded database gets them too.
UPDATE [dbo].[System_Setting]
SET [UiSettings] = CASE
	WHEN [SettingId] = 'security.registration.mode' THEN '{"Arbiter":"LorroZa.Web.Manage.Modules.Settings.SettingArbiter","Model":"LorroZa.Web.Manage.Modules.Settings.ListSettingUIO","Items":[{"Key":"Disabled","Value":"Disabled"},{"Key":"RequiresApproval","Value":"Requires Approval"},{"Key":"Enabled","Value":"Enabled"}]}'
	WHEN [DataType] = 2 THEN '{"Arbiter":"LorroZa.Web.Manage.Modules.Settings.SettingArbiter","Model":"LorroZa.Web.Manage.Modules.Settings.IntegerSettingUIO"}'
	ELSE '{"Arbiter":"LorroZa.Web.Manage.Modules.Settings.SettingArbiter","Model":"LorroZa.Web.Manage.Modules.Settings.StringSettingUIO"}'
END
WHERE [UiSettings] IS NULL AND [DataType] IN (1, 2)
GO

-- The built-in groups (IdentityType 2 Everyone, 3 Administrators, 4 System Administrators), found by name.
INSERT INTO [dbo].[Identity] ([IdentityType], [Name], [Description], [CreatedBy], [CreatedDate])
SELECT v.[IdentityType], v.[Name], v.[Description], 'system', GETDATE()
FROM (VALUES
	(2, 'Everyone', 'All users'),
	(3, 'Administrators', 'Administrators of the application'),
	(4, 'System Administrators', 'Administrators of the application and its system settings')
) AS v ([IdentityType], [Name], [Description])
WHERE NOT EXISTS (SELECT 1 FROM [dbo].[Identity] i WHERE i.[IdentityType] = v.[IdentityType])
GO

-- The administrator of a new installation: user "admin", initial password "admin", to be changed at the first
-- sign-in. The hash is Crypto.HashPassword's (PBKDF2, 16-byte salt, 32-byte hash, 10000 iterations, base64).
-- INFO: Administrator: user "admin", initial password "admin" (change it at the first sign-in).
INSERT INTO [dbo].[Identity] ([IdentityType], [Name], [Description], [IsApproved], [IsVerified], [IsPasswordChangeRequired], [LicenseType], [PropertiesXML], [CreatedBy], [CreatedDate])
SELECT 0, 'admin', 'Administrator', 1, 1, 1, 1,
	'<Properties xmlns="http://schemas.garvira.com/v5.2/Core" xmlns:i="http://www.w3.org/2001/XMLSchema-instance"><PasswordHash>JGsbJ5eSBjkga0uD7K/N6yO64p84LUgJG1+3Jh4oJTrWW+XL0rt6QWtixx9OvviA</PasswordHash></Properties>',
	'system', GETDATE()
WHERE NOT EXISTS (SELECT 1 FROM [dbo].[Identity] WHERE [IdentityType] = 0)
GO

INSERT INTO [dbo].[Group_Member] ([GroupId], [MemberId], [CreatedBy], [CreatedDate])
SELECT g.[IdentityID], u.[IdentityID], 'system', GETDATE()
FROM [dbo].[Identity] AS g, [dbo].[Identity] AS u
WHERE g.[IdentityType] IN (3, 4) AND u.[IdentityType] = 0 AND u.[Name] = 'admin'
	AND NOT EXISTS (SELECT 1 FROM [dbo].[Group_Member] m WHERE m.[GroupId] = g.[IdentityID] AND m.[MemberId] = u.[IdentityID])
GO

-- The built-in rule scripts that the events run (LorroZa.Services.Rules.RuleEvent), without content until a user
-- writes one.
INSERT INTO [dbo].[Rule_Script] ([ScriptID], [Name], [Description], [Category], [IsBuiltIn], [CreatedBy], [CreatedDate])
SELECT CAST(v.[ScriptID] AS UNIQUEIDENTIFIER), v.[Name], v.[Description], 'Events', 1, 'system', GETDATE()
FROM (VALUES
	('1AED632D-9134-47DD-8BE9-E0D5439A2A52', 'Decision.BeforeExecute', 'Runs before a process decision is executed'),
	('94669768-D2C6-4430-874D-F434DB06B6D2', 'Decision.AfterExecute', 'Runs after a process decision is executed'),
	('E4A538FA-FCEC-4FAE-ABB0-4A4F54F4DD6A', 'Entity.Create', 'Runs when an entity is created'),
	('F2B0222B-716A-4D3A-9AF9-2F4BA8B55E87', 'Entity.Edit', 'Runs when an entity is edited'),
	('E9019428-06F8-4274-A318-7955B33CEF4C', 'Entity.Delete', 'Runs when an entity is deleted'),
	('91794449-2F45-47BA-94A9-A2491686078A', 'Entity.Restore', 'Runs when an entity is restored from the recycle bin'),
	('97C067C2-62D1-4B1E-8201-7069032D733A', 'Entity.Activate', 'Runs when an entity is activated'),
	('C590F8C8-330B-40D7-B794-E228F934E8AF', 'Entity.Deactivate', 'Runs when an entity is deactivated'),
	('7BB7F9E4-DE01-4EFF-96FB-56205152A0F0', 'Entity.Reparent', 'Runs when an entity is moved to another parent'),
	('CA2FA06E-A918-4A99-8643-FE8F81B3C7A2', 'File.Create', 'Runs when a file is added'),
	('A432B443-C1BC-417F-B8C5-76A38F493E33', 'File.Edit', 'Runs when a file is edited'),
	('F94F8A3A-37A4-44F4-9A10-18B5A5BD6F26', 'File.Delete', 'Runs when a file is deleted'),
	('A7C70D7D-143D-4BF5-8F98-0AE96AD2F427', 'File.Restore', 'Runs when a file is restored from the recycle bin'),
	('A09060C4-47FA-47AE-9D13-049212F1A6D1', 'File.Move', 'Runs when a file is moved'),
	('56155F5D-9364-4FBA-9A44-0DE0288FA68D', 'ListItem.Create', 'Runs when a list item is created'),
	('1E4A0E4F-31FA-499A-8121-68ADAAA96115', 'ListItem.Edit', 'Runs when a list item is edited'),
	('AFB15CC6-5D30-4CA4-A65E-398AAE6C3E7F', 'ListItem.Delete', 'Runs when a list item is deleted'),
	('9E148371-0C1E-4027-868C-97063741810E', 'Variable.Edit', 'Runs when a system variable is edited')
) AS v ([ScriptID], [Name], [Description])
WHERE NOT EXISTS (SELECT 1 FROM [dbo].[Rule_Script] s WHERE s.[ScriptID] = CAST(v.[ScriptID] AS UNIQUEIDENTIFIER))
GO

-- The file repository, its root under /tmp/lorroza with the work directory.
INSERT INTO [dbo].[File_Repository] ([Name], [FilesPerContainer], [RecoveryAge], [RootPath], [CreatedBy], [CreatedDate])
SELECT 'Default', 5000, 3, '/tmp/lorroza/files', 'system', GETDATE()
WHERE NOT EXISTS (SELECT 1 FROM [dbo].[File_Repository])
GO

-- The built-in entity type of files (LorroZa.Core.Files.File.CUSTOM_ID), not explorable: the search's filters and the
-- Hub's search list it first and then the explorable types.
INSERT INTO [dbo].[Entity_Type] ([CustomID], [Name], [Description], [Icon], [IsBuiltIn], [IsExplorable], [CreatedBy], [CreatedDate])
SELECT 'sys.file', 'File', 'Files stored in the file repository', 'DOCUMENT.PNG', 1, 0, 'system', GETDATE()
WHERE NOT EXISTS (SELECT 1 FROM [dbo].[Entity_Type] WHERE [CustomID] = 'sys.file')
GO

-- The kinds of extension column (LorroZa.Core.Extensions.ExtensionColumnType), by the custom IDs that the Manage
-- screens, the data loader and the configuration import name.
INSERT INTO [dbo].[Extension_Column_Type] ([CustomID], [Name], [Description], [Icon], [ClassName], [Sequence])
SELECT v.[CustomID], v.[Name], v.[Description], v.[Icon], 'LorroZa.Core.Extensions.' + v.[ClassName] + ', LorroZaCore', v.[Sequence]
FROM (VALUES
	('string', 'Text', 'Text of any length', 'font', 'StringColumn', 1),
	('int32', 'Integer', 'A whole number (32-bit)', 'hashtag', 'Int32Column', 2),
	('int64', 'Long Integer', 'A whole number (64-bit)', 'hashtag', 'Int64Column', 3),
	('decimal', 'Decimal', 'A number with decimal places', 'calculator', 'DecimalColumn', 4),
	('datetime', 'Date/Time', 'A date and time', 'calendar', 'DateTimeColumn', 5),
	('boolean', 'Yes/No', 'A check box', 'check-square', 'BooleanColumn', 6),
	('single', 'Single Selection', 'One item of a selection list', 'list', 'SingleSelectListColumn', 7),
	('multi', 'Multiple Selection', 'Any items of a selection list', 'list-ul', 'MultiSelectListColumn', 8),
	('entity', 'Entity', 'A reference to an entity', 'cube', 'EntityColumn', 9),
	('user', 'User', 'A reference to a user', 'user', 'UserColumn', 10)
) AS v ([CustomID], [Name], [Description], [Icon], [ClassName], [Sequence])
WHERE NOT EXISTS (SELECT 1 FROM [dbo].[Extension_Column_Type] AS t WHERE t.[CustomID] = v.[CustomID])
GO

-- The kinds of explorer forms (LorroZa.Core.Explorer.FormType), by the custom IDs that the code asks for, with the
-- form class each one builds and the icon a new folder of the kind takes.
INSERT INTO [dbo].[Form_Type] ([CustomID], [Name], [Description], [Icon], [Sequence], [FormClassName])
SELECT v.[CustomID], v.[Name], v.[Description], v.[Icon], v.[Sequence], v.[FormClassName]
FROM (VALUES
	('tabbed', 'Tabbed', 'Shows the folder''s tabs', 'folder_window.png', 1, 'LorroZa.Core.Explorer.TabbedForm, LorroZaCore'),
	('canvas', 'Canvas', 'A form designed on a canvas', 'text_rich_colored.png', 2, 'LorroZa.Core.Explorer.CanvasForm, LorroZaCore'),
	('content.list', 'Content List', 'The entities below the entity', 'folder_cubes.png', 3, 'LorroZa.Core.Explorer.ContentListForm, LorroZaCore'),
	('list.data', 'List Data', 'The rows of a list extension', 'text_rich_colored.png', 4, 'LorroZa.Core.Explorer.ListDataForm, LorroZaCore'),
	('file.folder', 'File Folder', 'The files put in the folder', 'folder.png', 5, 'LorroZa.Core.Explorer.FileFolderForm, LorroZaCore'),
	('file.explorer', 'File Explorer', 'The entity''s files', 'folder_view.png', 6, 'LorroZa.Core.Explorer.FileExplorerForm, LorroZaCore'),
	('html.template', 'HTML Template', 'A page made from an HTML template resource', 'text_rich_colored.png', 7, 'LorroZa.Core.Explorer.HtmlTemplateForm, LorroZaCore'),
	('custom', 'Custom', 'A page at a URL', 'symbol_at.png', 8, 'LorroZa.Core.Explorer.CustomForm, LorroZaCore')
) AS v ([CustomID], [Name], [Description], [Icon], [Sequence], [FormClassName])
WHERE NOT EXISTS (SELECT 1 FROM [dbo].[Form_Type] t WHERE t.[CustomID] = v.[CustomID])
GO

-- The built-in file type's ACL, root folder (a tabbed form) and management view (the "EntityManager" view anchored on
-- the type), as EntityType.Create gives a new type; made while the type has none. The view ships with the install, so
-- it is built-in (ViewType 1), as the configuration import expects of a new database. The script runs alone, so the
-- newest row is the one just made.
INSERT INTO [dbo].[ACL] ([Type], [CreatedBy], [CreatedDate])
SELECT 1, 'system', GETDATE() FROM [dbo].[Entity_Type] WHERE [CustomID] = 'sys.file' AND [AclID] IS NULL
GO
UPDATE [dbo].[Entity_Type] SET [AclID] = (SELECT MAX([AclID]) FROM [dbo].[ACL]) WHERE [CustomID] = 'sys.file' AND [AclID] IS NULL
GO
INSERT INTO [dbo].[Form] ([FormTypeID], [FormClass], [CreatedBy], [CreatedDate])
SELECT t.[FormTypeID], 'TabbedForm', 'system', GETDATE() FROM [dbo].[Form_Type] AS t, [dbo].[Entity_Type] AS e
WHERE t.[CustomID] = 'tabbed' AND e.[CustomID] = 'sys.file' AND e.[RootFolderID] IS NULL
GO
INSERT INTO [dbo].[Explorer_Folder] ([Name], [EntityTypeID], [FormID], [Icon], [IsActive], [IsHidden], [IsTab], [Sequence], [CreatedBy], [CreatedDate])
SELECT e.[Name], e.[EntityTypeID], (SELECT MAX([FormID]) FROM [dbo].[Form]), e.[Icon], 1, 0, 0, 0, 'system', GETDATE()
FROM [dbo].[Entity_Type] AS e WHERE e.[CustomID] = 'sys.file' AND e.[RootFolderID] IS NULL
GO
UPDATE [dbo].[Entity_Type] SET [RootFolderID] = (SELECT MAX([FolderID]) FROM [dbo].[Explorer_Folder]) WHERE [CustomID] = 'sys.file' AND [RootFolderID] IS NULL
GO
INSERT INTO [dbo].[View] ([Name], [ViewType], [TemplateID], [Bounds], [Design], [CreatedBy], [CreatedDate])
SELECT 'entity.type:' + CAST(e.[EntityTypeID] AS NVARCHAR(16)), 1, m.[TemplateID],
	'<ViewBounds xmlns="http://schemas.datacontract.org/2004/07/LorroZa.Core.Queries"><Anchor><DocTypes /><Nodes><Node><Types>'
	+ CAST(e.[EntityTypeID] AS NVARCHAR(16)) + '</Types></Node></Nodes></Anchor><Columns><Items /></Columns><Condition><Conditions><Items /></Conditions><Filters><Items /></Filters><IsEnabled>false</IsEnabled><Operator>AND</Operator></Condition><SearchColumns><Items /></SearchColumns></ViewBounds>',
	m.[Design], 'system', GETDATE()
FROM [dbo].[Entity_Type] AS e, [dbo].[View] AS m WHERE e.[CustomID] = 'sys.file' AND e.[ViewID] IS NULL AND m.[CustomID] = 'EntityManager'
GO
UPDATE [dbo].[Entity_Type] SET [ViewID] = (SELECT MAX([ViewID]) FROM [dbo].[View]) WHERE [CustomID] = 'sys.file' AND [ViewID] IS NULL
GO
