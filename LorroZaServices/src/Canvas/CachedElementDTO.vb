' Abstract element base that adds cache bookkeeping to ElementDTO: an optional age in minutes, an
' expiration count, an optional last-updated time, a document Guid and an optional entity number.
' It only holds these values; nothing here reads or compares them, so any expiry rule lives in the
' code that fills them.
Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Canvas

    <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
    Public MustInherit Class CachedElementDTO

        Inherits ElementDTO

        Private _CacheAgeMins As Integer?
        ''' <summary>
        ''' Unlike its nullable neighbours, CacheExpiration cannot be absent and reads 0 when never
        ''' set.
        ''' </summary>
        Private _CacheExpiration As Integer
        Private _CacheLastUpdated As Date?
        ''' <summary>
        ''' A plain Guid, so it always carries a value on the wire, even if never assigned.
        ''' </summary>
        Private _CacheDocumentID As Guid
        Private _CacheEntityID As Integer?

        <DataMember>
        Public Property CacheAgeMins As Integer?
            Get
                Return _CacheAgeMins
            End Get
            Set(value As Integer?)
                _CacheAgeMins = value
            End Set
        End Property

        <DataMember>
        Public Property CacheExpiration As Integer
            Get
                Return _CacheExpiration
            End Get
            Set(value As Integer)
                _CacheExpiration = value
            End Set
        End Property

        <DataMember>
        Public Property CacheLastUpdated As Date?
            Get
                Return _CacheLastUpdated
            End Get
            Set(value As Date?)
                _CacheLastUpdated = value
            End Set
        End Property

        <DataMember>
        Public Property CacheDocumentID As Guid
            Get
                Return _CacheDocumentID
            End Get
            Set(value As Guid)
                _CacheDocumentID = value
            End Set
        End Property

        <DataMember>
        Public Property CacheEntityID As Integer?
            Get
                Return _CacheEntityID
            End Get
            Set(value As Integer?)
                _CacheEntityID = value
            End Set
        End Property

    End Class

End Namespace
