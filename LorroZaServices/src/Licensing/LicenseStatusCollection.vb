Imports System.Collections.Generic
Imports System.Runtime.Serialization

Namespace Licensing
	''' <summary>
	''' Provides a collection of <see cref="LicenseStatusDTO">license statuses</see>.
	''' </summary>
	<CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Status")>
	Public NotInheritable Class LicenseStatusCollection
		Inherits List(Of LicenseStatusDTO)

		''' <summary>
		''' Create a new instance.
		''' </summary>
		Public Sub New()
			' Collection data contracts are instantiated through a parameterless constructor on
			' deserialization, so keep this public one.
			MyBase.New()
		End Sub

	End Class
End Namespace
