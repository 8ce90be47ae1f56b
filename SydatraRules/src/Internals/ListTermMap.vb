Namespace Internals

    ''' <summary>
    ''' Map of ordered lists
    ''' </summary>
    Friend NotInheritable Class ListTermMap
        Inherits ObjectMap(Of IListTerm)

        ''' <summary>
        ''' Passes the context through to ObjectMap, which XElementMap and JTokenMap do without.
        ''' </summary>
        Friend Sub New(ByVal ctx As Context)
            MyBase.New(ctx)
        End Sub

    End Class
End Namespace
