Imports System.Runtime.Serialization

Namespace Events

	''' <summary>
	''' A single event that is logged
	''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class EventDTO

		''' <summary>
		''' Indicates the unique ID of the event
		''' </summary>
		<DataMember()>
		Public Property EventID As Long

		''' <summary>
		''' The date that the event occurred
		''' </summary>
		<DataMember()>
		Public Property EventDate As Date

		''' <summary>
		''' The level of the event
		''' </summary>
		<DataMember()>
		Public Property Level As String

		''' <summary>
		''' The category of event (for instance, a tag noting what system of the application
		''' is the source of the event)
		''' </summary>
		<DataMember()>
		Public Property Category As String

		''' <summary>
		''' The event message
		''' </summary>
		<DataMember()>
		Public Property Message As String

		''' <summary>
		''' Additional event details (for instance, debugging information)
		''' </summary>
		<DataMember()>
		Public Property Details As String

		''' <summary>
		''' The URL associated with the event being logged (e.g. a webpage hash)
		''' </summary>
		<DataMember()>
		Public Property URL As String

		''' <summary>
		''' The user agent associated with the event (the entity, e.g. browser, version and
		''' platform that originated the event)
		''' </summary>
		<DataMember()>
		Public Property UserAgent As String

		''' <summary>
		''' The user name associated with the event (a user account in the system, the user
		''' that generated the event)
		''' </summary>
		<DataMember()>
		Public Property UserName As String

	End Class

End Namespace
