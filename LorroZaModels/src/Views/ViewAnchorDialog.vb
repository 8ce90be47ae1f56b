' Builds the startup data for a client-side anchor dialog from one view state. The constructor
' copies the state and its id, and GetClientInitData bundles them with permission flags and two
' lookups that resolve the ids in ViewState.Bounds.Anchor to names.
Imports LorroZa.Core
Imports LorroZa.Core.Queries
Imports System.ComponentModel.DataAnnotations

Namespace Views

	Public Class ViewAnchorDialog

#Region " Constructors "

		''' <summary>
		''' LinkedViewCount is not set here, so it stays 0 unless the caller assigns it.
		''' </summary>
		Public Sub New(ByVal state As ViewStateModel)
			ViewState = state.ViewState
			ViewStateId = state.ViewStateId
		End Sub

#End Region

#Region " Properties "

		Public Property ViewStateId As String

		Public Property LinkedViewCount As Integer

		Protected Property ViewState As ViewState

#End Region

#Region " Methods "

		Public Function GetClientInitData() As Dictionary(Of String, Object)

			GetClientInitData = New Dictionary(Of String, Object) From {
				{"viewStateId", ViewStateId},
				{"linkedViewCount", LinkedViewCount},
				{"anchors", GetAnchorData()},
				{"canEditDocTypeTargets", ViewState.CanEditDocTypeTargets},
				{"canEditEntTypeTargets", ViewState.CanEditEntTypeTargets},
				{"documentTypes", GetDocumentTypes()}
			}

		End Function

		Private Function GetAnchorData() As List(Of Object)

			GetAnchorData = New List(Of Object)
			Dim item As List(Of Object)

			' Each anchor node is itself a collection of entity type ids, so the result is a list
			' of lists of Key/Value pairs whose Value is the loaded type name.
			For Each node In ViewState.Bounds.Anchor

				item = New List(Of Object)
				For Each et In node
					item.Add(New With {.Key = et, .Value = EntityType.Load(et).Name})
				Next

				GetAnchorData.Add(item)

			Next


		End Function

		Private Function GetDocumentTypes() As List(Of Object)

			GetDocumentTypes = New List(Of Object)
			Dim doc As DocumentType = Nothing

			For Each id In ViewState.Bounds.Anchor.DocTypes
				doc = DocumentType.Load(id)
				' Document types that fail to load are skipped rather than added as empty entries.
				If doc Is Nothing Then Continue For
				GetDocumentTypes.Add(New With {.Key = doc.Id, .Value = doc.Name, .Category = doc.Category})
			Next

		End Function

#End Region

	End Class

End Namespace
