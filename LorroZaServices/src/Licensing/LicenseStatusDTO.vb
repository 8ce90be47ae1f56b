Imports System.Runtime.Serialization
Namespace Licensing
	''' <summary>
	''' Provides details of the status of a <see cref="LicenseDTO">license</see>.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="Status")>
	Public NotInheritable Class LicenseStatusDTO
		''' <summary>
		''' Gets or sets the name of the product.
		''' </summary>
		<DataMember> Public Property Product As String
		''' <summary>
		''' Gets or sets whether the license is valid.
		''' </summary>
		<DataMember> Public Property IsValid As Boolean
		''' <summary>
		''' Gets or sets the error message if the license is invalid.
		''' </summary>
		<DataMember> Public Property Message As String
	End Class
End Namespace
