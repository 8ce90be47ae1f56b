' Abstract element that tracks cache bookkeeping: the document and entity IDs its data was loaded
' for, a last-updated time and an expiration setting. LoadActual and LoadCachedData both stamp the
' context's document and entity IDs. ClearCache hands the element to the shared ElementCache
' instance. Only CacheExpiration is marked as a data member, so the data contract serializer does
' not write the other cache fields.
Imports System.Runtime.Serialization

Namespace Canvas

    <DataContract(Namespace:="http://schemas.vendor.example/v6.0.0/canvas")> _
    Public MustInherit Class CachedElement
        Inherits Element

#Region " Properties "

        <DataMember(Order:=1, EmitDefaultValue:=False)> _
        Public Property CacheExpiration As Integer


        Public Property CacheDocumentID As Guid?
        Public Property CacheEntityID As Integer?
        Public Property CacheLastUpdated As DateTime?

        ''' <summary>
        ''' Returns the current age of the cached data, or null if the cache has not been populated yet.
        ''' </summary>
        Public Property CacheAgeMins As Integer?
            Get
                If CacheLastUpdated Is Nothing Then
                    Return Nothing
                End If

                Dim now As Date = Date.Now
                Dim age As TimeSpan = now.Subtract(CacheLastUpdated.Value)

                ' CInt rounds to the nearest whole number, with ties going to the even number, so
                ' an age of 2.5 minutes reports 2 and 3.5 reports 4. A CacheLastUpdated later than
                ' the local clock gives a negative age.
                Return CInt(age.TotalMinutes)
            End Get
            Set(value As Integer?)
                ' This property is provided for serialization compatibility.
            End Set
        End Property

#End Region

#Region " Constructors "

        Protected Sub New()
        End Sub

        Protected Sub New(id As Guid)
            Me.ID = id
        End Sub

#End Region

#Region " Methods "

        Public Overrides Sub ClearCache(ctx As ICanvasContext)
            ElementCache.Instance.Clear(ctx, Me)
        End Sub

        Public Overrides Sub LoadActual(ctx As ICanvasContext)
            MyBase.LoadActual(ctx)

            Me.CacheDocumentID = ctx.DocumentID
            Me.CacheEntityID = ctx.EntityID
        End Sub

        Public Overridable Sub LoadCachedData(ctx As ICanvasContext, values As LorroZa.Services.Rules.ContextValueCollection)
            Me.CacheDocumentID = ctx.DocumentID
            Me.CacheEntityID = ctx.EntityID
        End Sub

#End Region

    End Class

End Namespace
