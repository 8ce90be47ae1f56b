Imports ct = LorroZa.Core.Tags

Namespace Handlers
	''' <summary>the data tags handler for tags</summary>
	Friend NotInheritable Class TagHandler
		Inherits DataTagHandler(Of TagHandler)

#Region " Handler Properties "

		''' <summary>the list of handled tag keys</summary>
		Protected Overrides ReadOnly Property Keys As IEnumerable(Of String)
			Get
				Return {"tag"}
			End Get
		End Property

#End Region

#Region " Methods "

		''' <summary>gets the requested data</summary>
		''' <remarks>fetch methods are expected to either return a value or throw an exception</remarks>
		Public Overrides Function GetData(path As DataTagPath) As Object
			Dim entity = path.Entity
			If entity Is Nothing Then Return Nothing

			If Not path.HasNext() Then Throw New DataTagException(DataTagError.MissingObjectID, path.URL, "Tag name is required!")
			Dim tagName = path.GetNextKey()
			Dim tagDef = ct.Tag.Load(tagName)
			' The tag must be defined, so an unknown name is an error instead of a silent False.
			If tagDef Is Nothing Then Throw New DataTagException(DataTagError.ObjectNotFound, path.URL, "Tag not found!")

			' Membership is checked with the tag name exactly as written in the path.
			Dim result = entity.Tags.Contains(tagName)
			If path.URL.HasFormat Then Return FormatBoolean(path, result, "Yes,No")
			Return result
		End Function

#End Region

	End Class
End Namespace
