' Carries one licensing event as a WCF data contract named LicensingEvent: its identifier, when it
' happened, whether it succeeded, and its message, details and URL.
Imports System.Runtime.Serialization
Namespace Licensing
	''' <summary>
	''' Provides details of a licensing event.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="LicensingEvent")>
	Public NotInheritable Class LicensingEventDTO
		<DataMember> Public Property EventID As Long
		<DataMember> Public Property EventDate As Date
		<DataMember> Public Property Success As Boolean
		<DataMember> Public Property Message As String
		<DataMember> Public Property Details As String
		<DataMember> Public Property URL As String
	End Class
End Namespace
