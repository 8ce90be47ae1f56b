' Holds one product's license entry (its id, name and license XML) as a data contract for service
' serialization.
Imports System.Runtime.Serialization

Namespace Elixir

	<DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")> _
	Public NotInheritable Class ElixirLicense

#Region "Public Properties"

		<DataMember()>
		Public Property ProductID As Guid

		<DataMember()>
		Public Property ProductName As String

		<DataMember()>
		Public Property LicenseXML As String

#End Region

	End Class

End Namespace
