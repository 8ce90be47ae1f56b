' Shows a file's details as seven properties, each marked Lock and StringEditor and ordered 1 to
' 7. Load fills them from the dialog object's entity ID and name and from named entries in its
' Properties collection.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Files

	''' <summary>
	''' Resources come from the FileSettings entry of Resources.Features.
	''' </summary>
	<ResourceAssignment(GetType(Resources.Features), "FileSettings")>
	Public Class FilePropertiesSettingsFeature
		Inherits Feature(Of FilePropertiesDialogUIO)

		Sub New(parent As TargetContext)
			MyBase.New(parent)
		End Sub

		''' <summary>
		''' Id is an Integer, yet it uses the same StringEditor as the text fields.
		''' </summary>
		<Order(1)>
		<Lock>
		<StringEditor()>
		Public Property Id As Integer

		<Order(2)>
		<Lock>
		<StringEditor()>
		Public Property FileName As String

		<Order(3)>
		<Lock>
		<StringEditor()>
		Public Property FileType As String

		<Order(4)>
		<Lock>
		<StringEditor()>
		Public Property FileSize As String

		<Order(5)>
		<Lock>
		<StringEditor()>
		Public Property MimeType As String

		<Order(6)>
		<Lock>
		<StringEditor()>
		Public Property CreatedBy As String

		<Order(7)>
		<Lock>
		<StringEditor()>
		Public Property CreatedDate As String

		''' <summary>
		''' Loads the feature settings data.
		''' </summary>
		Public Overrides Sub Load()
			' A Nothing EntityID raises InvalidOperationException here, before any other field is
			' set.
			Id = Target.EntityID.Value

			FileName = Target.EntityName
			CreatedBy = Target.Properties.GetValue(Of String)("CreatedBy")
			' CreatedDate is read as a Date and converted with the default ToString, so its text
			' follows the current culture's format.
			CreatedDate = Target.Properties.GetValue(Of Date)("CreatedDate").ToString()
			FileSize = Target.Properties.GetValue(Of String)("FileSize")
			FileType = Target.Properties.GetValue(Of String)("FileType")
			MimeType = Target.Properties.GetValue(Of String)("MimeType")

		End Sub

	End Class

End Namespace
