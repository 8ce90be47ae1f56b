Imports System.Runtime.Serialization
Imports LorroZa.Services.Canvas

''' <summary>
''' The entity whose data an element shows: the given entity, an ancestor of the canvas's entity
''' (Depth levels up), or the canvas's entity itself; the Global scope shows data of no entity.
''' </summary>
<DataContract(Namespace:=CanvasElement.CanvasNS)>
Public NotInheritable Class ElementContext

    <DataMember(Order:=1)>
    Public Property Scope As ElementContextScope = ElementContextScope.DescendantsOnly

    <DataMember(Order:=2, EmitDefaultValue:=False)>
    Public Property EntityId As Integer?

    <DataMember(Order:=3)>
    Public Property Depth As Integer

    ''' <summary>
    ''' The context the element's data is read in. An ancestor that is not found is an error of
    ''' the element, and the canvas's own context is kept.
    ''' </summary>
    Public Function GetScopedContext(ByVal ctx As ICanvasContext, ByVal element As Element) As ICanvasContext
        If Me.Scope = ElementContextScope.Global Then Return ctx.Create()
        If Me.EntityId.HasValue Then Return ctx.Create(Me.EntityId.Value)

        If Me.Depth > 0 AndAlso ctx.EntityID.HasValue Then
            Dim ent As EntityBase = ctx.GetEntity(ctx.EntityID.Value, Me.Depth)
            If ent Is Nothing Then
                element.AddError(My.Resources.ENTITY_NOT_FOUND)
                Return ctx
            End If
            Return ctx.Create(ent.Id)
        End If

        Return ctx
    End Function

End Class
