' Declares three ExtensionFieldDTO subclasses for boolean, date and decimal form fields. The date
' and decimal fields share one shape: a column format, a format, and the value as a RawValue
' string. These contracts therefore do no parsing or formatting of the value themselves.
#Region " References "
Imports System.Runtime.Serialization

#End Region

Namespace Canvas.Forms

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="BooleanField")>
	Public NotInheritable Class BooleanFieldDTO
		Inherits ExtensionFieldDTO

#Region " Declarations "

#End Region

#Region " Properties "

		<DataMember()>
		Public Property ItemIcon As String

		<DataMember()>
		Public Property ItemLabel As String

		''' <summary>
		''' A nullable Boolean gives three states: True, False, and Nothing for a value that was not
		''' set.
		''' </summary>
		<DataMember()>
		Public Property Value As System.Nullable(Of Boolean)

#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="DateField")>
	Public NotInheritable Class DateFieldDTO
		Inherits ExtensionFieldDTO

#Region " Declarations "

#End Region

#Region " Properties "

		<DataMember()>
		Public Property ColumnFormat As String

		<DataMember()>
		Public Property Format As String

		''' <summary>
		''' Held as text rather than a DateTime, so the serializer never converts it. Any parsing
		''' against Format is left to whoever reads it.
		''' </summary>
		<DataMember()>
		Public Property RawValue As String

#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="DecimalField")>
	Public NotInheritable Class DecimalFieldDTO
		Inherits ExtensionFieldDTO

#Region " Declarations "

#End Region

#Region " Properties "

		<DataMember()>
		Public Property ColumnFormat As String

		<DataMember()>
		Public Property Format As String

		''' <summary>
		''' Held as text rather than a Decimal, so a value such as 12.50 keeps its trailing zero on
		''' the round trip.
		''' </summary>
		<DataMember()>
		Public Property RawValue As String

#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

End Namespace
