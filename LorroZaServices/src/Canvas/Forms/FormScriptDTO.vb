' Describes a script bound to a form event. It holds an optional Guid ID, script names, the event
' name and a string-keyed bag of Object context values.
#Region " References "
Imports System
Imports System.Collections.Generic
Imports System.Runtime.Serialization


#End Region

Namespace Canvas.Forms

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class FormScriptDTO

#Region " Declarations "

#End Region

#Region " Properties "

		<DataMember()>
		Public Property ScriptID As System.Nullable(Of Guid)

		<DataMember()>
		Public Property ScriptName As String

		<DataMember()>
		Public Property DefaultScriptName As String

		<DataMember()>
		Public Property EventName As String

		''' <summary>
		''' The New initializer runs only for objects built in code. DataContractSerializer skips
		''' constructors, so after deserialization Context holds whatever the payload gave, possibly
		''' Nothing.
		''' </summary>
		<DataMember()>
		Public Property Context As New FormContextValueCollection

#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

	''' <summary>
	''' Values are typed Object, so each entry serializes only if its runtime type is one the
	''' serializer knows.
	''' </summary>
	<CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", KeyName:="ID", ItemName:="Item", ValueName:="Value")>
	Public NotInheritable Class FormContextValueCollection
		Inherits Dictionary(Of String, Object)

#Region " Declarations "

#End Region

#Region " Properties "

#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

End Namespace
