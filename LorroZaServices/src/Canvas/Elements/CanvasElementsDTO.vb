' Data contracts for canvas elements and two canvas helper types, all serialized by
' DataContractSerializer into one shared XML namespace. Each element class sets an explicit
' contract Name, so renaming a class leaves its wire name unchanged, while changing Name or
' Namespace changes the contract itself. Element classes extend ElementDTO, except ReportDTO,
' which extends CachedElementDTO.
Imports Sydatra.Services.Canvas
Imports Sydatra.Services.Canvas.Elements
Imports System.Runtime.Serialization

Namespace Canvas.Elements

	<DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="Button")>
    Public NotInheritable Class ButtonDTO
        Inherits ElementDTO

		<DataMember()>
		Public Property Label As String

		<DataMember()>
		Public Property Tooltip As String

		''' <summary>
		''' The New initializer runs only when code constructs the object; DataContractSerializer
		''' creates instances without running constructors or initializers, so Enabled stays Nothing
		''' after deserializing a message that omits it. OnClick below, and the same properties on
		''' the other element classes, behave the same way.
		''' </summary>
		<DataMember()>
		Public Property Enabled As New BooleanPropertyDTO()

		<DataMember()>
		Public Property OnClick As New ActionDTO()

		''' <summary>
		''' Not a data member, so the enum stays out of the Button contract; its single value
		''' matches the OnClick property by name.
		''' </summary>
		Public Enum [Error]
            OnClick
        End Enum

    End Class

    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="Hyperlink")>
    Public NotInheritable Class HyperlinkDTO
        Inherits ElementDTO

        <DataMember()>
        Public Property Label As String

        <DataMember()>
        Public Property Tooltip As String

        <DataMember()>
        Public Property Enabled As New BooleanPropertyDTO()

        <DataMember()>
        Public Property OnClick As New ActionDTO()

        Public Enum [Error]
            OnClick
        End Enum

    End Class

    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="ImageButton")>
    Public NotInheritable Class ImageButtonDTO
        Inherits ElementDTO

        <DataMember()>
        Public Property Image As String

        <DataMember()>
        Public Property Tooltip As String

        <DataMember()>
        Public Property Enabled As New BooleanPropertyDTO()

		<DataMember()>
		Public Property OnClick As New ActionDTO()

        ''' <summary>
        ''' Two values here, each matching a property of the same name, Image and OnClick.
        ''' </summary>
        Public Enum [Error]
            Image
            OnClick
        End Enum

    End Class

    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="Image")>
    Public NotInheritable Class ImageDTO
        Inherits ElementDTO

        <DataMember()>
        Public Property Image As String

        <DataMember()>
        Public Property Tooltip As String

        Public Enum [Error]
            Image
        End Enum

    End Class

    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="Markup")>
    Public NotInheritable Class MarkupDTO
        Inherits ElementDTO

        <DataMember()>
        Public Property Markup As String

    End Class

    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="Report")>
    Public NotInheritable Class ReportDTO
        Inherits CachedElementDTO

        <DataMember()>
        Public Property EntityID As New IntegerPropertyDTO()

        ''' <summary>
        ''' Nullable, so a report with no ID set serializes as a nil element rather than as 0.
        ''' </summary>
        <DataMember()>
        Public Property ReportID As Integer?

        <DataMember()>
        Public Property ReportName As String

        <DataMember()>
        Public Property Data As String

        Public Enum [Error]
            ReportID
        End Enum

    End Class

    ''' <summary>
    ''' The shape classes from here to RightTriangle add no members; only their class and contract
    ''' Name set them apart when serialized.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="Ellipse")>
    Public NotInheritable Class EllipseDTO
        Inherits ElementDTO
    End Class

    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="IsoscelesTriangle")>
    Public NotInheritable Class IsoscelesTriangleDTO
        Inherits ElementDTO
    End Class

    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="Line")>
    Public NotInheritable Class LineDTO
        Inherits ElementDTO
    End Class

    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="Rectangle")>
    Public NotInheritable Class RectangleDTO
        Inherits ElementDTO
    End Class

    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="RightTriangle")>
    Public NotInheritable Class RightTriangleDTO
        Inherits ElementDTO
    End Class

    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="Text")>
    Public NotInheritable Class TextDTO
        Inherits ElementDTO

        <DataMember()>
        Public Property Text As String

    End Class

End Namespace

Namespace Canvas

	''' <summary>
	''' Each dictionary entry is written as an Item element holding its key in ID and its value in
	''' Value. Values are typed Object, so the serializer must know each value's runtime type when
	''' writing it.
	''' </summary>
	<CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Item", KeyName:="ID", ValueName:="Value")>
	Public NotInheritable Class DocumentScriptContextDTO
		Inherits Dictionary(Of String, Object)
	End Class

	''' <summary>
	''' No Name is given, so the contract name defaults to the class name StringPropertyDTO.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
	Public NotInheritable Class StringPropertyDTO

		<DataMember()>
		Public Property Text As String

		<DataMember()>
		Public Property Value As String
	End Class


End Namespace
