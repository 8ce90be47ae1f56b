Imports System.Net
Imports System.Web.Mvc
Imports LorroZa.Client.Shared.Web.Filters
Imports LorroZa.Models
Imports LorroZa.Models.Common
Imports LorroZa.Models.Personalization
Imports Sydatra.Core.Internals
Imports LorroZa.Core.Personalization

Public Class PersonalizationController
	Inherits HubAreaController

#Region "Actions"

	''' <summary>
	''' Renders the preferences form with a freshly constructed model.
	''' </summary>
	<HttpGet>
	Function Preferences() As ActionResult
		Return View("~/Views/Personalization/Preferences/Preferences.vbhtml", New LorroZa.Models.Personalization.Preferences())
	End Function

	''' <summary>
	''' The ValidateModelState filter runs before Save. The response is 200 with no body.
	''' </summary>
	<HttpPost, ValidateModelState>
	Function Preferences(ByVal model As LorroZa.Models.Personalization.Preferences) As ActionResult
		model.Save()
		Return New HttpStatusCodeResult(HttpStatusCode.OK)
	End Function

	<HttpGet>
	Function Favorites() As ActionResult
		Return View("~/Views/Personalization/Favorites/Favorites.vbhtml", New LorroZa.Models.Personalization.Favorites())
	End Function

	''' <summary>
	''' An id of Nothing opens the editor for a new list. The popup list-properties layout is
	''' selected before rendering.
	''' </summary>
	<HttpGet>
	Function FavoriteListEditor(id As Integer?) As ActionResult
		Dim editor = New FeaturedObjectEditor(GetType(FavoriteList), id, True)
		editor.Display = FeaturedObjectEditor.DisplayType.PopupListProperties

		Return View(FeaturedObjectEditor.View, editor)
	End Function

	''' <summary>
	''' HasTarget chooses between updating an existing list and creating a new one, so a single
	''' endpoint serves both modes of the editor. The client receives the same result data either
	''' way.
	''' </summary>
	<HttpPost, ValidateModelState>
	Function FavoriteListEditor(ByVal model As FeaturedObjectEditor) As ActionResult
		If model.FeaturedObject.HasTarget Then
			model.Save()
		Else
			model.Create()
		End If
		Return Json(model.FeaturedObject.GetClientResultData())
	End Function

	<HttpGet>
	Function FavoriteLists() As ActionResult
		Return JsonNet(FavoriteListModel.List())
	End Function

	''' <summary>
	''' ids are the items offered for adding to a favorites list, bound from the request.
	''' </summary>
	<HttpGet>
	Function AddToFavoritesDialog(ByVal ids As List(Of Integer)) As ActionResult
		Return View("~/Views/Personalization/Favorites/Dialogs/AddToFavoritesDialog.vbhtml",
					New AddToFavoritesDialog(ids))
	End Function

	<HttpPost>
	Function AddToFavoritesDialog(ByVal model As AddToFavoritesDialog) As ActionResult
		model.Save()
		Return New HttpStatusCodeResult(HttpStatusCode.OK)
	End Function

	''' <summary>
	''' Deletes a whole favorite list by id and returns 200 with no body.
	''' </summary>
	<HttpPost>
	Function DeleteFavoriteList(ByVal id As Integer) As ActionResult

		FavoriteListModel.Delete(id)
		Return New HttpStatusCodeResult(HttpStatusCode.OK)

	End Function

	''' <summary>
	''' Deletes a single favorite by id.
	''' </summary>
	<HttpPost>
	Function DeleteFavorite(ByVal id As Integer) As ActionResult

		FavoriteModel.Delete(id)
		Return New HttpStatusCodeResult(HttpStatusCode.OK)

	End Function

#End Region

End Class
