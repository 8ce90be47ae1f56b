' Edits a view's searchable columns by moving them through the base dialog's Data string as JSON.
Imports Sydatra
Imports LorroZa.Core
Imports LorroZa.Core.Queries

Namespace Views

	Public Class ViewBoundsSearchablesDialog
		Inherits ViewConfigurationDialog

#Region " Constructors "

		Public Sub New()
		End Sub
		Public Sub New(ByVal state As ViewStateModel)
			MyBase.New(state)
		End Sub

#End Region

#Region " Methods "

		''' <summary>
		''' Serializes each searchable column as a dictionary, so Data holds a JSON array of
		''' objects.
		''' </summary>
		Protected Overrides Sub Populate()

			Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
			Data = js.Serialize((From col In ViewState.GetSearchableColumns()
								 Select col.ToDictionary()).ToList())

		End Sub

		''' <summary>
		''' Deserializes the JSON in Data into column models, replaces the state's searchable
		''' columns with them, and then saves the state.
		''' </summary>
		Public Sub Save()
			ViewState.SetSearchableColumns(New System.Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of List(Of ViewSearchColumnModel))(Data))
			ViewState.Save()
		End Sub

#End Region

#Region " Properties "

#End Region

	End Class

End Namespace
