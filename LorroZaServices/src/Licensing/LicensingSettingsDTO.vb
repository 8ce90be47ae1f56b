' Carries licensing settings as a WCF data contract named LicensingSettings.
Imports System.Runtime.Serialization
Imports Sydatra.Services
Namespace Licensing
	''' <summary>
	''' Provides details of the licensing settings.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="LicensingSettings")> <HasNotLogged()>
	Public NotInheritable Class LicensingSettingsDTO
		''' <summary>
		''' True applies only on construction; a deserialized instance missing this member gets
		''' False, since DataContractSerializer skips initializers.
		''' </summary>
		<DataMember> Public Property Enabled As Boolean = True
		<DataMember> Public Property ServerURL As String
		<DataMember> Public Property Interval As Integer
		<DataMember> Public Property NotifyInterval As Integer
		<DataMember> <NotLogged> Public Property NotifyMessage As String
		<DataMember> Public Property NotifyOnError As String
	End Class
End Namespace
