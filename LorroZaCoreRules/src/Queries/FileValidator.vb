' Accepts the "entity" and "file" keywords, the two that FileFilter registers handlers for.
Namespace Queries
	Friend NotInheritable Class FileValidator
		Inherits ForEachValidator

		#Region "Ctor"
		Friend Sub New()
			MyBase.New()
			MyBase.Keywords.Add("entity")
			MyBase.Keywords.Add("file")
		End Sub
		#End Region

	End Class
End Namespace
