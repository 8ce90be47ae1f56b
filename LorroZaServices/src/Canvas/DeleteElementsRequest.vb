' Request message naming a session and a document and carrying the elements to delete, in the same
' shape as CreateElementsRequest without Reset.
Imports System.Runtime.Serialization
Imports System.ServiceModel

Namespace Canvas

    <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
    Public NotInheritable Class DeleteElementsRequest

        Private _SessionID As Guid
        Private _DocumentID As Guid
        ''' <summary>
        ''' Nothing is set in a constructor, so Elements stays Nothing until a caller assigns a
        ''' collection.
        ''' </summary>
        Private _Elements As ElementCollection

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

    End Class

End Namespace
