' Request message naming a session and a document and carrying the elements to create there, plus
' a Reset flag. No constructor does any setup, so Elements is Nothing until assigned and Reset
' defaults to False.
Imports System.Runtime.Serialization
Imports System.ServiceModel

Namespace Canvas

    <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
    Public NotInheritable Class CreateElementsRequest

        Private _SessionID As Guid
        Private _DocumentID As Guid
        ''' <summary>
        ''' Holds ElementDTO subclasses; each concrete type must be among those registered through
        ''' ElementDTO.AddKnownType for the serializer to announce it.
        ''' </summary>
        Private _Elements As ElementCollection
        Private _Reset As Boolean

        <DataMember>
        Public Property SessionID As Guid
            Get
                Return _SessionID
            End Get
            Set(value As Guid)
                _SessionID = value
            End Set
        End Property

        <DataMember>
        Public Property DocumentID As Guid
            Get
                Return _DocumentID
            End Get
            Set(value As Guid)
                _DocumentID = value
            End Set
        End Property

        <DataMember>
        Public Property Elements As ElementCollection
            Get
                Return _Elements
            End Get
            Set(value As ElementCollection)
                _Elements = value
            End Set
        End Property

        <DataMember>
        Public Property Reset As Boolean
            Get
                Return _Reset
            End Get
            Set(value As Boolean)
                _Reset = value
            End Set
        End Property

    End Class

End Namespace
