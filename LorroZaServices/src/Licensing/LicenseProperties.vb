Imports System.Runtime.Serialization

Namespace Licensing

	''' <summary>
	''' Collection of licence properties to be sent to the server
	''' </summary>
	<CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services", KeyName:="Name", ItemName:="Property", ValueName:="Value")>
	Public NotInheritable Class LicenseProperties
		Inherits Dictionary(Of String, Object)

		Public Sub New()
			MyBase.New()
		End Sub

		''' <summary>
		''' Copies the entries using the default case-sensitive key comparer, whatever comparer the
		''' source used. A null source throws.
		''' </summary>
		Public Sub New(items As Dictionary(Of String, Object))
			MyBase.New(items)
		End Sub


	End Class

End Namespace
