' Specializes ObjectMap for MailAttachments objects without adding any members.
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Notifications

Namespace Internals

	Friend NotInheritable Class AttachmentsMap
		Inherits ObjectMap(Of MailAttachments)

	End Class

End Namespace
