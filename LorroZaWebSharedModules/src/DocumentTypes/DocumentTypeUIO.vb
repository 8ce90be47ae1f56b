Imports LorroZa.Services.DocumentTypes

Namespace DocumentTypes
    ''' <summary>
    ''' Web-side description of a document type. EntityTypes starts as an empty collection, so
    ''' callers can add to it without a null check.
    ''' </summary>
    Public Class DocumentTypeUIO
        ''' <summary>
        ''' Nullable, so Nothing means no id has been set.
        ''' </summary>
        Public Property Id As Integer?
        Public Property CanvasId As Guid?

        ''' <summary>
        ''' Free-form identifier kept alongside the integer Id.
        ''' </summary>
        Public Property CustomId As String

        ' / <summary>
        ' / The category of this document type
        ' / </summary>
        Public Property Category As String

        ' / <summary>
        ' / The name of this document type
        ' / </summary>
        ' / <value></value>
        Public Property Name() As String

        ' / <summary>
        ' / The description of this document type
        ' / </summary>
        ' / <value></value>
        Public Property Description() As String

        ' / <summary>
        ' / Is this document type is assignable
        ' / </summary>
        ' / <value></value>
        Public Property IsAssignable() As Boolean

        ' / <summary>
        ' / Does this document type is default
        ' / </summary>
        ' / <value></value>
        Public Property IsDefault() As Boolean

        ' / <summary>
        ' / The entity types this document type is restricted by
        ' / </summary>
        ' / <value></value>
        Public Property EntityTypes() As EntityTypeCollection = New EntityTypeCollection()
    End Class
End Namespace
