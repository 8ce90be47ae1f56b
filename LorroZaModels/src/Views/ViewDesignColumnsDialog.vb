' Edits a view's design columns, which are read directly from the state and written back from the
' JSON held in Data.
Imports Sydatra
Imports LorroZa.Core
Imports LorroZa.Core.Queries

Namespace Views

	Public Class ViewDesignColumnsDialog
		Inherits ViewConfigurationDialog

#Region " Constructors "
		Public Sub New()
		End Sub
		Public Sub New(ByVal state As ViewStateModel)
			MyBase.New(state)
		End Sub
#End Region

#Region " Methods "

		Public Sub Save()
			ViewState.SetDesignColumns(New System.Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of List(Of ViewDesignColumnModel))(Data))
			ViewState.Save()
		End Sub

		''' <summary>
		''' Passes the column objects themselves rather than a JSON string, along with whether the
		''' view can be anchored.
		''' </summary>
		Public Function GetClientInitData() As Dictionary(Of String, Object)
			GetClientInitData = New Dictionary(Of String, Object) From {
				{"viewStateId", ViewStateId},
				{"columns", ViewState.GetDesignColumns()},
				{"isAnchorable", ViewState.IsAnchorable}
			}
		End Function

#End Region

#Region " Properties "

#End Region

	End Class

End Namespace
