Namespace Queries
	''' <summary>
	''' The [Where] of a for-each-entity query also takes entity(...), as EntityFilter does.
	''' </summary>
	Friend NotInheritable Class EntityValidator
		Inherits ForEachValidator

		Friend Sub New()
			MyBase.New()
			MyBase.Keywords.Add("entity")
		End Sub

	End Class
End Namespace
