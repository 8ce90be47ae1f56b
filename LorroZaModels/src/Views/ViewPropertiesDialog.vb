' Backs the dialog for editing an existing view's name, category, custom ID, description and
' visibility. The state id is resolved lazily from ViewStateIdText, the state is cached after its
' first load, and editor rights decide which custom ID and category rules apply.
Imports Sydatra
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
	Public Class ViewPropertiesDialog

#Region " Constructors "
		Public Sub New()
			'Do nothing.
		End Sub
		Public Sub New(ByVal stateId As ViewStateId)
			' Setting the backing field directly means the getter never has to parse
			' ViewStateIdText for this instance.
			_viewStateId = stateId 'Prevent rules validation.
			ViewStateIdText = stateId.GetId()
			ViewProperties = New ViewModel(ViewStateId.GetViewState())
		End Sub
#End Region

#Region " Variables "
		Private _viewStateId As ViewStateId
		Private _viewState As ViewState
		Public Property ViewProperties As New ViewModel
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
		''' <summary>
		''' Copies the edited fields onto the view held by the cached state. It returns True
		''' whenever it finishes without raising a rule violation.
		''' </summary>
		Public Function Save() As Boolean

			Dim target As Core.Queries.View = ViewState.View
			target.Name = ViewProperties.Name
			target.Category = ViewProperties.Category

			' AndAlso means non-publishers never call SetCustomId, so their custom ID input is
			' ignored. For publishers, a False result raises a violation tied to the CustomId
			' field.
			If IsPublisher AndAlso Not target.SetCustomId(ViewProperties.CustomId, True) Then
				LorroZa.Web.RuleViolationManager.Throw(Of ViewPropertiesDialog, String)(Me, Function(o) o.ViewProperties.CustomId, "The custom ID is already in use by another view.")
			End If

			target.Description = ViewProperties.Description
			target.IsPublic = ViewProperties.IsPublic

			Return True

		End Function
		''' <summary>
		''' Publishers choose from source-view categories, and everyone else chooses from user-view
		''' categories.
		''' </summary>
		Public Function GetCategories() As IList(Of String)
			If IsPublisher Then
				Return Queries.View.GetCategories(Core.Queries.ViewType.Source, False)
			Else
				Return Queries.View.GetCategories(Core.Queries.ViewType.User, True)
			End If
		End Function
#End Region

	End Class

End Namespace
