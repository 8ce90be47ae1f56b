' Indexes the argument terms of a term collection by their ID, so callers can test for an argument
' and fetch it by name. Unknown IDs yield Nothing rather than an error.
Namespace Internals
	Friend NotInheritable Class ArgCollection

		' =====================================================================

		Friend Sub New(ByVal args As TermCollection)
			For Each arg In args("arg").OfType(Of ArgTerm)()
				' Dictionary.Add throws on a repeated ID, so two arguments with the same ID make
				' construction fail.
				Items.Add(arg.ID, arg)
			Next
		End Sub

		Private ReadOnly Items As New Dictionary(Of String, Term)
		Default Friend ReadOnly Property Item(ByVal id As String) As Term
			Get
				Return GetArg(id)
			End Get
		End Property

		' =====================================================================

		Friend Function Contains(ByVal id As String) As Boolean
			Return Items.ContainsKey(id)
		End Function

		Friend Function GetArg(ByVal id As String) As Term
			Dim arg As Term = Nothing
			If Not Items.TryGetValue(id, arg) Then Return Nothing Else Return arg
		End Function

	End Class
End Namespace
