Imports System.Runtime.Serialization

Namespace Events

	''' <summary>
	''' Arguments used for the AddEvent method
	''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class AddEventDTO

		''' <summary>
		''' The level of the event
		''' </summary>
		<DataMember()>
		Public Property Level As EventLevel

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

	End Class

End Namespace
