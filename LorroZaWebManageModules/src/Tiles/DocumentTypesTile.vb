' Document Types tile in the Object Model group: Initialize sets its icon, label and resource
' description, and RegisterScripts adds one client script.
Namespace Tiles
	Public Class DocumentTypesTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "document_information.png"
			MyBase.Label = "Document Types"
			MyBase.Description = My.Resources.Resources.Module_DocumentTypes_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("document-types", "PDJS.Manage.DocumentTypes.DocumentTypesModule")
		End Sub

		#End Region

	End Class
End Namespace
