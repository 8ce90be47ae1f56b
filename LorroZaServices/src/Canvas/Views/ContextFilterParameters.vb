' Object-valued dictionary serialized as Parameter entries, with ordinal case-insensitive keys.
Imports System.Collections.Generic
Imports System.Runtime.Serialization

Namespace Canvas.Views
	''' <summary>
	''' Parameters for to be supplied to the service
	''' </summary>
	<CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Parameter")>
	Public NotInheritable Class ContextFilterParameters
		Inherits Dictionary(Of String, Object)

		Public Sub New()
			MyBase.New(StringComparer.OrdinalIgnoreCase)
		End Sub

		Public Sub New(that As IDictionary(Of String, Object))
			' Copying a source whose keys differ only by case throws, since each key is added
			' under this comparer.
			MyBase.New(that, StringComparer.OrdinalIgnoreCase)
		End Sub
	End Class
End Namespace
