Imports ce = LorroZa.Core.Expressions

Namespace Handlers
	''' <summary>the data tags handler for expressions</summary>
	Friend NotInheritable Class ExpressionHandler
		Inherits DataTagHandler(Of ExpressionHandler)

#Region " Handler Properties "

		''' <summary>the list of handled tag keys</summary>
		Protected Overrides ReadOnly Property Keys As IEnumerable(Of String)
			Get
				Return {"expr", "expression"}
			End Get
		End Property

#End Region

#Region " Methods "

		''' <summary>gets the requested data</summary>
		''' <remarks>fetch methods are expected to either return a value or throw an exception</remarks>
		Public Overrides Function GetData(path As DataTagPath) As Object
			Dim entity = path.Entity
			' Expressions are evaluated against an entity, so with none bound this returns Nothing
			' instead of an error.
			If entity Is Nothing Then Return Nothing

			If Not path.HasNext() Then Throw New DataTagException(DataTagError.MissingObjectID, path.URL, "Expression name is required!")
			Dim expression = ce.NamedExpression.Load(path.GetNextKey())
			If expression Is Nothing Then Throw New DataTagException(DataTagError.ObjectNotFound, path.URL, "Expression not found!")

			Dim result As Boolean = expression.Evaluate(entity)
			' With a format given, the result becomes text through FormatBoolean with "Yes,No".
			' Otherwise the raw Boolean is returned.
			If path.URL.HasFormat Then Return FormatBoolean(path, result, "Yes,No")
			Return result
		End Function

#End Region

	End Class
End Namespace
