' Endpoints that read, store and search the bounds and design filter conditions of the active view
' state. Reads return the condition together with the view state id, whether it is anchorable, and
' the palette's anchor list. Writes replace the condition and save at once. Searches pass term,
' depth, paging and exclusions to the view state's finder.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports System.Web.Mvc
Imports LorroZa.Client.ViewState
Imports System.Net
Imports LorroZa.Models.Views
Imports LorroZa.Web.Bounds
Imports LorroZa.Web.Design
Imports LorroZa.Web

Public Class ViewFiltersController
	Inherits ViewConfigurationController

	<HttpGet>
	Public Function GetBounds() As ActionResult
		Return Sydatra.Client.Web.Serialization.JsonNetResult.GetResult(New With {.viewStateId = Me.ViewStateId, .condition = ActiveViewState.GetBoundsFilters(), .isAnchorable = ActiveViewState.IsAnchorable, .anchors = GetAnchors()})
	End Function

	<HttpPost>
	Public Function SetBounds(condition As ConditionModel) As ActionResult
		ActiveViewState.SetBoundsFilters(condition)
		' Saving right after the change persists it, so the next GetBounds reflects it; the 200
		' response carries no body.
		ActiveViewState.Save()
		Return New HttpStatusCodeResult(HttpStatusCode.OK)
	End Function

	<HttpGet>
	Public Function GetDesign() As ActionResult
		Return Sydatra.Client.Web.Serialization.JsonNetResult.GetResult(New With {.viewStateId = Me.ViewStateId, .condition = ActiveViewState.GetDesignFilters(), .isAnchorable = ActiveViewState.IsAnchorable, .anchors = GetAnchors()})
	End Function

	<HttpPost>
	Public Function SetDesign(condition As ConditionModel) As ActionResult
		ActiveViewState.SetDesignFilters(condition)
		ActiveViewState.Save()
		Return New HttpStatusCodeResult(HttpStatusCode.OK)
	End Function

	<HttpPost>
	Public Function SearchBounds(term As String, depth As Integer, exclude As HashSet(Of String)) As ActionResult
		Dim d As Dictionary(Of String, Object) = Nothing
		' PageAndSort from the base controller supplies the paging and sorting for the search.
		Dim args As FindViewComponentsArgs = New FindViewComponentsArgs() With {.depth = depth, .term = term, .info = MyBase.PageAndSort, .exclude = exclude}
		d = (ActiveViewState.Finder.FindBoundsFilters(args)).ToDictionary()
		Return MyBase.Json(d, JsonRequestBehavior.AllowGet)
	End Function

	<HttpPost>
	Public Function SearchDesign(term As String, depth As Integer, exclude As HashSet(Of String)) As ActionResult
		Dim d As Dictionary(Of String, Object) = Nothing
		Dim args As FindViewComponentsArgs = New FindViewComponentsArgs() With {.depth = depth, .term = term, .info = MyBase.PageAndSort, .exclude = exclude}
		d = (ActiveViewState.Finder.FindDesignFilters(args)).ToDictionary()
		Return MyBase.Json(d, JsonRequestBehavior.AllowGet)
	End Function

	Private Function GetAnchors() As List(Of ListItem)
		Dim ret As New List(Of ListItem)
		' Anchors are numbered by position: nodes A then B yield A with Value 0 and B with Value
		' 1, and a missing anchor gives an empty list.
		Dim anchor = ActiveViewState.ViewState.LoadPalette().Anchor
		If anchor IsNot Nothing Then
			Dim i = 0
			For Each node In anchor
				ret.Add(New ListItem() With {.Name = node.Name, .Value = i})
				i = i + 1
			Next
		End If
		Return ret
	End Function


	''' <summary>
	''' Serialized shape of one anchor entry in the GetBounds and GetDesign payloads.
	''' </summary>
	Private Class ListItem

		Public Property Name() As String

		Public Property Value() As Integer

	End Class

End Class
