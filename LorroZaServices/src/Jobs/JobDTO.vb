' Carries a job's identity, run settings, script link, run times, status, schedule and audit
' fields across the service boundary as a WCF data contract, with no behaviour of its own.
Imports System.Runtime.Serialization

Namespace Jobs
	''' <summary>
	''' DTO for Jobs.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
	Public NotInheritable Class JobDTO
		<DataMember> Public Property ID As Guid
		<DataMember> Public Property Name As String
		<DataMember> Public Property Description As String
		<DataMember> Public Property RunAs As String
		<DataMember> Public Property RunAsDefault As String
		<DataMember> Public Property NotifyOnError As String
		<DataMember> Public Property NotifyOnSuccess As String
		<DataMember> Public Property ScriptID As Guid?
		<DataMember> Public Property ScriptName As String
		<DataMember> Public Property LastRunAt As Date?
		<DataMember> Public Property NextRunAt As Date?
		<DataMember> Public Property Status As JobStatus
		<DataMember> Public Property Message As String
		''' <summary>
		''' The schedule starts as a new instance only when the class is constructed;
		''' DataContractSerializer skips initializers on deserialization, so a received job may hold
		''' Nothing here.
		''' </summary>
		<DataMember> Public Property Schedule As New JobScheduleDTO
		<DataMember> Public Property CreatedBy As String
		<DataMember> Public Property CreatedDate As Date
		<DataMember> Public Property ChangedBy As String
		<DataMember> Public Property ChangedDate As Date?
	End Class
End Namespace
