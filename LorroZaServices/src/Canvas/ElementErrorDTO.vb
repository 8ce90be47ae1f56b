Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Canvas

    ''' <summary>
    ''' Sent as "Error". ComponentID is nullable, so an error need not point at a component. Code is
    ''' 0 and Recoverable is False when unset.
    ''' </summary>
    <DataContract(Name:="Error", [Namespace]:="http://schemas.example/v5.3.0/services")>
    Public NotInheritable Class ElementErrorDTO

        ''' <summary>
        ''' The serializer reads and writes these fields only through the DataMember properties
        ''' below; the fields themselves carry no contract attribute.
        ''' </summary>
        Private _Code As Integer
        Private _ComponentID As Guid?
        Private _Message As String
        Private _Recoverable As Boolean

        ''' <summary>
        ''' With no Name or Order given, the element is called "Code", and members go out
        ''' alphabetically: Code, ComponentID, Message, Recoverable.
        ''' </summary>
        <DataMember>
        Public Property Code As Integer
            Get
                Return _Code
            End Get
            Set(value As Integer)
                ' No range check is done, so negative and zero codes are stored as given.
                _Code = value
            End Set
        End Property

        ''' <summary>
        ''' Nothing links this to Code; either can be set alone.
        ''' </summary>
        <DataMember>
        Public Property ComponentID As Guid?
            Get
                Return _ComponentID
            End Get
            Set(value As Guid?)
                _ComponentID = value
            End Set
        End Property

        <DataMember>
        Public Property Message As String
            Get
                Return _Message
            End Get
            Set(value As String)
                ' Nothing is stored as is and written as a nil element.
                _Message = value
            End Set
        End Property

        <DataMember>
        Public Property Recoverable As Boolean
            Get
                Return _Recoverable
            End Get
            Set(value As Boolean)
                ' This class only carries the flag and never acts on it.
                _Recoverable = value
            End Set
        End Property

    End Class

End Namespace
