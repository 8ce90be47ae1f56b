''' <summary>
''' Nullable cache fields stay Nothing until assigned; CacheDocumentId defaults to an empty Guid.
''' </summary>
Public Class CachedElement
    Inherits Element

    Public Property CacheAgeMins() As Integer?
    Public Property CacheExpiration() As Integer = 120 ' Max Cache Duration in Minutes (2 hours) until Document Rebuilt
    Public Property CacheLastUpdated() As Date?
    Public Property CacheEntityId() As Integer?
    Public Property CacheDocumentId() As Guid

End Class
