Imports System.Runtime.Serialization
Imports Sydatra.Services
Imports Sydatra.Services.Licensing

Namespace Licensing
	''' <summary>
	''' Provides details of a <see cref="License">license</see>.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="License")> <HasNotLogged()>
	Public NotInheritable Class LicenseDTO
		''' <summary>
		''' Gets or sets the license content.
		''' </summary>
		<NotLogged> <DataMember> Public Property Content As String
		''' <summary>
		''' Gets or sets the properties of the <see cref="License"/>.
		''' </summary>
		<DataMember> Public Property Properties As LicensePropertyCollection
	End Class
End Namespace
