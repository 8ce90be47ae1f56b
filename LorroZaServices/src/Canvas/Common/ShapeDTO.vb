' Declares the serializable shape elements of a canvas, each a sealed ElementDTO subclass with its
' own contract Name. Each of the six overrides IsCreatable to return False. That property has no
' DataMember, so it is never written to the wire. Only TextDTO adds a data member of its own, the
' Text string; the other five serialize just the members they inherit from ElementDTO.
#Region " References "
Imports System.Runtime.Serialization


#End Region

Namespace Canvas.Common

	''' <summary>
	''' The contract name Ellipse, not the class name, is what the payload carries. The class adds
	''' no DataMember, so its payload holds only inherited members.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="Ellipse")>
	Public NotInheritable Class EllipseDTO
		Inherits ElementDTO

#Region " Declarations "

#End Region

#Region " Properties "

		''' <summary>
		''' Not marked DataMember, so both sides get False from this override and nothing is sent
		''' for it.
		''' </summary>
		Public Overrides ReadOnly Property IsCreatable As Boolean
			Get
				Return False
			End Get
		End Property


#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="IsoscelesTriangle")>
	Public NotInheritable Class IsoscelesTriangleDTO
		Inherits ElementDTO

#Region " Declarations "

#End Region

#Region " Properties "

		Public Overrides ReadOnly Property IsCreatable As Boolean
			Get
				Return False
			End Get
		End Property


#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="Line")>
	Public NotInheritable Class LineDTO
		Inherits ElementDTO

#Region " Declarations "

#End Region

#Region " Properties "

		Public Overrides ReadOnly Property IsCreatable As Boolean
			Get
				Return False
			End Get
		End Property


#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="Rectangle")>
	Public NotInheritable Class RectangleDTO
		Inherits ElementDTO

#Region " Declarations "

#End Region

#Region " Properties "

		Public Overrides ReadOnly Property IsCreatable As Boolean
			Get
				Return False
			End Get
		End Property


#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="RightTriangle")>
	Public NotInheritable Class RightTriangleDTO
		Inherits ElementDTO

#Region " Declarations "

#End Region

#Region " Properties "

		Public Overrides ReadOnly Property IsCreatable As Boolean
			Get
				Return False
			End Get
		End Property


#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="Text")>
	Public NotInheritable Class TextDTO
		Inherits ElementDTO

#Region " Declarations "

#End Region

#Region " Properties "

		''' <summary>
		''' The only serialized member any shape here adds beyond ElementDTO. It is Nothing when
		''' absent from the payload.
		''' </summary>
		<DataMember()>
		Public Property Text As String

		Public Overrides ReadOnly Property IsCreatable As Boolean
			Get
				Return False
			End Get
		End Property


#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

End Namespace
