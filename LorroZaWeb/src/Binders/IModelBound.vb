Namespace Binders
    ''' <summary>
    ''' A model that names its concrete type in the request: the property implementing Binding
    ''' gives the name of the request value (ModelName.PropertyName) that holds the type name.
    ''' </summary>
    Public Interface IModelBound
        ReadOnly Property Binding As String
    End Interface
End Namespace
