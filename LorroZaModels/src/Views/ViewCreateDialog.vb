' Backs the dialog that creates a new source view. The constructor fills the creatable templates
' and the source-view categories. CreateNewView checks the custom ID, builds the view from the
' chosen template, applies the entered properties, persists the view and returns its new id as
' text.
Imports Sydatra
Imports Sydatra.Core.Internals
Imports LorroZa.Core
Imports LorroZa.Core.Queries

Namespace Views

	Public Class ViewCreateDialog

#Region " Constructors "

		Public Sub New()
			Populate()
		End Sub

#End Region

#Region " Properties "

		Public Property ViewProperties As New ViewModel

		Public Property Templates As New List(Of KeyValuePair(Of Integer, String))

		Public Property Categories As New List(Of String)

#End Region

#Region " Methods "

		Private Sub Populate()
			For Each template In QueryTemplate.ListCreatable()
				Templates.Add(New KeyValuePair(Of Integer, String)(template.Id, template.Name))
			Next
			Categories.AddRange(Core.Queries.View.GetCategories(ViewType.Source, False))
		End Sub

		''' <summary>
		''' A duplicate custom ID raises a rule violation before anything is created.
		''' </summary>
		Public Function CreateNewView() As String

			'Checks that custom ID is unique.
			If Sydatra.Data.Entities.ElementWithCustomId(Of Core.Queries.View, Integer).Exists(ViewProperties.CustomId) Then
				LorroZa.Web.RuleViolationManager.Throw("The Custom ID is already in use by another view.")
			End If

			' ViewTemplateId is nullable, and reading .Value throws if no template was chosen.
			Dim newView As Core.Queries.View = Core.Queries.View.CreateSourceView(Sydatra.Data.Entities.PersistableBase(Of QueryTemplate, Integer).Load(ViewProperties.ViewTemplateId.Value), ViewProperties.Name, ViewProperties.Description)
			newView.SetCustomId(ViewProperties.CustomId, False)
			newView.Category = ViewProperties.Category
			newView.IsPublic = ViewProperties.IsPublic
			newView.Persist()

			Return newView.Id.ToString()

		End Function


		''' <summary>
		''' Turns the category list into a JSON array string, for example ["A","B"], so it can be
		''' embedded in page script.
		''' </summary>
		Public Function GetCategoriesJavaScriptArray() As String

			Return (New System.Web.Script.Serialization.JavaScriptSerializer()).Serialize(Categories.ToArray())

		End Function

#End Region

	End Class

End Namespace
