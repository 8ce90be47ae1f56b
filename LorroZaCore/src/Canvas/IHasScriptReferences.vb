Namespace Canvas

	''' <summary>
	''' Implemented if the class contains script references.
	''' </summary>
	Public Interface IHasScriptReferences

		''' <summary>
		''' Returns the IDs of the referenced scripts.
		''' </summary>
		Function GetScriptIDs() As IEnumerable(Of Guid)

	End Interface
End Namespace
