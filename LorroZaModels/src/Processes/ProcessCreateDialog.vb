Imports LorroZa.Core
Imports LorroZa.Models.EntityTypes
Imports System.Web.Mvc

Namespace Processes
	Public Class ProcessCreateDialog
		Public Sub New()
			MyBase.New()

			' Data is never Nothing, so the dialog always has a model to bind to.
			Data = New ProcessModel()
		End Sub

		Public Property Data() As ProcessModel

		''' <summary>
		''' Gets a list of entity types that processes can be applied to.
		''' </summary>
		Public Function GetEntityTypes() As SelectList
			Dim items As New List(Of Object)

			' Create an entry for the "Select..." item on the client.
			items.Add(New With {.value = "Select...", .name = CObj(Nothing)})

			' Bind the data.
			For Each type As EntityTypeModel In EntityTypeModel.GetEntityTypes
				items.Add(New With {.value = type.Name, .name = type.ID})
			Next
			' SelectList reads each item's "name" member as the option value and "value" as its
			' text. The placeholder is always the first option.
			Return New SelectList(items, "name", "value")
		End Function
	End Class
End Namespace
