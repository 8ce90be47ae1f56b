' Services
Imports System.Runtime.Serialization
Imports Sydatra.Services.Collections

Namespace Jobs

	''' <summary>
	''' Represents a request to pause or resume jobs.
	''' </summary>
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class SetPausedRequest

		''' <summary>
		''' True if all jobs should be changed; otherwise, false.
		''' </summary>
		''' <returns>True if all jobs should be changed; otherwise, false</returns>
		<DataMember()>
		Public Property All As Boolean

		''' <summary>
		''' The ids of the jobs whose status should be changed.
		''' </summary>
		''' <returns>The ids of the jobs whose status should be changed</returns>
		<DataMember()>
		Public Property JobIDs As GuidCollection = New GuidCollection()

		''' <summary>
		''' True if the jobs should be paused; false if they should be resumed.
		''' </summary>
		''' <returns>True if the jobs should be paused; false if they should be resumed</returns>
		<DataMember()>
		Public Property Paused As Boolean

	End Class

End Namespace
