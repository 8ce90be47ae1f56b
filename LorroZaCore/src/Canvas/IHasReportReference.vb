Namespace Canvas

	''' <summary>
	''' Implemented if the class contains a report reference.
	''' </summary>
	Public Interface IHasReportReference

		''' <summary>
		''' Returns the report ID property from the attributes or Nothing
		''' if the ID is not set.
		''' </summary>
		Function GetReportID() As Integer?

	End Interface
End Namespace
