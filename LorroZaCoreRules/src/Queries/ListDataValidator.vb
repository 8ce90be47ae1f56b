Namespace Queries
	''' <summary>
	''' It registers no keywords, unlike FileValidator, which adds entity and file.
	''' </summary>
	Friend NotInheritable Class ListDataValidator
		Inherits ForEachValidator

		#Region "Ctor"
		Friend Sub New()
			MyBase.New()
			'No Keywords are required or supported by this Validator.
		End Sub
		#End Region

	End Class
End Namespace
