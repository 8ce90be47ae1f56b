' Declares the abstract base for built-in form fields, which adds a serialized IsReadOnly flag on
' top of FormFieldDTO. It also declares two sealed subclasses whose only extra member is a string
' Value.
#Region " References "
Imports System.Runtime.Serialization

#End Region

Namespace Canvas.Forms

	''' <summary>
	''' Declared MustInherit, so only subclasses such as EntityDescriptionFieldDTO can be
	''' instantiated. With no Name set, its contract name is the class name BuiltInFieldDTO.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public MustInherit Class BuiltInFieldDTO
		Inherits FormFieldDTO

#Region " Declarations "

#End Region

#Region " Properties "

		''' <summary>
		''' A plain Boolean, so a payload that omits it deserializes to False.
		''' </summary>
		<DataMember(), Dynamic()>
		Public Property IsReadOnly As Boolean

#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="EntityDescriptionField")>
	Public NotInheritable Class EntityDescriptionFieldDTO
		Inherits BuiltInFieldDTO

#Region " Declarations "

#End Region

#Region " Properties "

		<DataMember()>
		Public Property Value As String

#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="EntityIconField")>
	Public NotInheritable Class EntityIconFieldDTO
		Inherits BuiltInFieldDTO

#Region " Declarations "

#End Region

#Region " Properties "

		<DataMember()>
		Public Property Value As String
#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

End Namespace
