' Wire contract for one action parameter: a name, a ParameterType, a label and a value, with no
' defaults or checks, so every member is Nothing or the enum's zero value until assigned.
Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Canvas

    <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
    Public NotInheritable Class ActionParameterDTO

        Private _Name As String
        Private _Type As ParameterType
        Private _Label As String
        ''' <summary>
        ''' Typed Object, so whatever runtime type is stored here must be one the serializer can
        ''' resolve, or serializing the parameter fails.
        ''' </summary>
        Private _Value As Object

        <DataMember>
        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(value As String)
                _Name = value
            End Set
        End Property

        <DataMember>
        Public Property Type As ParameterType
            Get
                Return _Type
            End Get
            Set(value As ParameterType)
                _Type = value
            End Set
        End Property

        <DataMember>
        Public Property Label As String
            Get
                Return _Label
            End Get
            Set(value As String)
                _Label = value
            End Set
        End Property

        <DataMember>
        Public Property Value As Object
            Get
                Return _Value
            End Get
            Set(value As Object)
                _Value = value
            End Set
        End Property

    End Class

End Namespace
