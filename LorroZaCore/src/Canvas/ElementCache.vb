Imports System.Runtime.Caching
Imports Sydatra.Core.Internals

Namespace Canvas

    ''' <summary>
    ''' Data of cached canvas elements, kept per element, document and entity for the element's
    ''' CacheExpiration minutes (while no expiration is set, the data is made anew each time).
    ''' </summary>
    Public NotInheritable Class ElementCache
        Inherits CacheManager

        Private NotInheritable Class Entry
            Public Data As Object
            Public Updated As Date
        End Class

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Instance As New ElementCache

        Public Sub Clear(ctx As ICanvasContext, e As CachedElement)
            RemoveObject(GetKey(ctx, e))
        End Sub

        ''' <summary>
        ''' Returns the element's cached data and stamps the element with its time; on a miss, the
        ''' data that factory makes (stored when the element has an expiration), or Nothing
        ''' without a factory.
        ''' </summary>
        Public Function GetData(Of T)(ctx As ICanvasContext, e As CachedElement, factory As Func(Of T)) As T
            Dim key As String = GetKey(ctx, e)
            Dim item As Entry = GetObject(Of Entry)(key)
            If item Is Nothing AndAlso factory IsNot Nothing Then
                item = New Entry With {.Data = factory(), .Updated = Date.Now}
                If e.CacheExpiration > 0 Then
                    SetObject(key, item, New CacheItemPolicy With {.AbsoluteExpiration = DateTimeOffset.Now.AddMinutes(e.CacheExpiration)})
                End If
            End If
            If item Is Nothing Then Return Nothing
            e.CacheLastUpdated = item.Updated
            Return CType(item.Data, T)
        End Function

        Private Overloads Function GetKey(ctx As ICanvasContext, e As CachedElement) As String
            Return MyBase.GetKey(e.ID, ctx.DocumentID, ctx.EntityID)
        End Function

    End Class

End Namespace
