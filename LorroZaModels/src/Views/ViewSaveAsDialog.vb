' Backs the "save as" dialog that copies an existing view. Populate prefills a renamed copy of the
' source view's properties and the category choices. Save checks the custom ID, creates either a
' source copy or a user copy depending on editor rights, applies the entered properties, persists
' the copy and returns its id as text.
Imports Sydatra
Imports Sydatra.Core.Internals
Imports LorroZa.Core
Imports LorroZa.Core.Queries
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc

Namespace Views

	''' <summary>
	''' Posted values reach the state id only through ViewStateIdText, which the ViewStateId getter
	''' parses on first access.
	''' </summary>
	<Bind(Exclude:="ViewStateId")>
	Public Class ViewSaveAsDialog
#Region " Constructors "
		Public Sub New()
			'Do nothing.
		End Sub
		''' <summary>
		''' The constructor sets the state id before Populate runs, because Populate reads it and
		''' IsPublisher depends on it.
		''' </summary>
		Public Sub New(ByVal stateId As ViewStateId)
			_viewStateId = stateId 'Prevent rules validation.
			Populate()
		End Sub
#End Region

#Region " Variables "
		Private _viewStateId As ViewStateId
		Private _viewState As ViewState
		Public Property ViewProperties As New ViewModel
		Public Property Categories As New List(Of String)
		Public Property ViewStateIdText As String
#End Region

#Region " Properties "
		Public ReadOnly Property ViewStateId As ViewStateId
			Get

				If _viewStateId Is Nothing AndAlso Not String.IsNullOrEmpty(ViewStateIdText) Then
					_viewStateId = New ViewStateId(ViewStateIdText)
				End If

				Return _viewStateId

			End Get
		End Property
		Public ReadOnly Property ViewState As ViewState
			Get
				_viewState = If(_viewState, ViewStateId.GetViewState())
				Return _viewState
			End Get
		End Property
		Public ReadOnly Property IsPublisher As Boolean
			Get
				Return ViewStateId.IsEditor
			End Get
		End Property
#End Region

#Region " Methods "
		Private Sub Populate()
			ViewStateIdText = ViewStateId.GetId()
			ViewProperties = New ViewModel(ViewStateId.GetViewState())
			' A source view named Sales becomes "Copy of Sales". Its description, custom ID and
			' public flag are then reset.
			ViewProperties.Name = String.Format("Copy of {0}", ViewProperties.Name)
			ViewProperties.Description = String.Empty
			ViewProperties.CustomId = String.Empty
			ViewProperties.IsPublic = False
			' Only publishers keep the source view's category; for everyone else it starts empty.
			ViewProperties.Category = If(IsPublisher, ViewProperties.Category, "")
			If IsPublisher Then
				Categories.AddRange(Core.Queries.View.GetCategories(Core.Queries.ViewType.Source, False))
			Else
				Categories.AddRange(Core.Queries.View.GetCategories(Core.Queries.ViewType.User, True))
			End If
		End Sub
		Public Function Save() As String

			Dim newView As Core.Queries.View = Nothing

			' The uniqueness check runs before either copy is created, so a taken custom ID stops
			' the save with nothing created.
			If Sydatra.Data.Entities.ElementWithCustomId(Of Core.Queries.View, Integer).Exists(ViewProperties.CustomId) Then
				LorroZa.Web.RuleViolationManager.Throw("The Custom ID is already in use by another view.")
			End If

			' Publishers get a source view and other users get a user view, each created from the
			' current state id.
			If IsPublisher Then
				newView = ViewState.View.CreateSourceView(ViewStateId, ViewProperties.Name, ViewProperties.Description)
				Dim newStateId As New ViewStateId(newView.Id, True)
			Else
				newView = ViewState.View.CreateUserView(ViewStateId, ViewProperties.Name, ViewProperties.Description)
				Dim newStateId As New ViewStateId(newView.Id)
			End If

			newView.SetCustomId(ViewProperties.CustomId, False)
			newView.Category = ViewProperties.Category
			newView.IsPublic = ViewProperties.IsPublic
			newView.Persist()

			Return newView.Id.ToString()

		End Function
		''' <summary>
		''' Serializes the category choices as a JSON array string for use in page script.
		''' </summary>
		Public Function GetCategoriesJavaScriptArray() As String
			Return (New System.Web.Script.Serialization.JavaScriptSerializer()).Serialize(Categories.ToArray())
		End Function
#End Region

	End Class


End Namespace
