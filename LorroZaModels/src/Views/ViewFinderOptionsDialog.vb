' Maps the current user's query-search preferences onto dialog fields and back. GenerateModel
' reads them, and Save writes them. Condense is the inverse of QuerySearchExpandResults.
Imports LorroZa.Core.Security
Imports System.Web.Script.Serialization

Namespace Views

	Public Class ViewFinderOptionsDialog

		Public Property Search As Integer
		Public Property Include As Integer
		Public Property Condense As Boolean

		''' <summary>
		''' Search and Include are bit masks. For example, with Search = 5 and a search-column flag
		''' of 4, 5 And 4 = 4, which is not zero, so the result is True. Values of any other type
		''' give False.
		''' </summary>
		Public Function IsSet(ByVal value As Object) As Boolean

			Select Case True
				Case TypeOf value Is Core.Queries.ColumnSource.SearchColumn
					Return (Search And CInt(CType(value, Core.Queries.ColumnSource.SearchColumn))) <> 0
				Case TypeOf value Is Core.Queries.ColumnCategory
					Return (Include And CInt(CType(value, Core.Queries.ColumnCategory))) <> 0
				Case Else
					Return False
			End Select

		End Function

		Public Sub Save()
			Dim currentUser As User = User.GetCurrentUser()
			currentUser.Preferences.QuerySearchExpandResults = Not Condense
			currentUser.Preferences.QuerySearchColumnMatch = Search
			currentUser.Preferences.QuerySearchCategoryExclude = Not Include
		End Sub

		Public Shared Function GenerateModel() As ViewFinderOptionsDialog

			Dim model As New ViewFinderOptionsDialog
			Dim currentUser As User = Nothing
			currentUser = User.GetCurrentUser()

			model.Condense = Not currentUser.Preferences.QuerySearchExpandResults
			model.Include = Not currentUser.Preferences.QuerySearchCategoryExclude
			model.Search = currentUser.Preferences.QuerySearchColumnMatch

			Return model

		End Function

	End Class

End Namespace
