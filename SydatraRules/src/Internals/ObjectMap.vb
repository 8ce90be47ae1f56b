Namespace Internals

    ''' <summary>
    ''' Named objects of one kind in one scope; the dictionary is created on the first Define.
    ''' A map made with the context also lets an undefined list or variable drop its context value.
    ''' </summary>
    Public MustInherit Class ObjectMap(Of T)
        Inherits Lazy(Of Dictionary(Of String, T))

        Private ReadOnly Context As Context

        Protected Sub New()
            Me.New(Nothing)
        End Sub

        Protected Sub New(ctx As Context)
            ' Not thread-safe, as the other scope maps.
            MyBase.New(False)
            Me.Context = ctx
        End Sub

        Public Sub Define(id As String, obj As T)
            Value(id) = obj
        End Sub

        Public Function GetObject(id As String, ByRef obj As T) As Boolean
            If Not IsValueCreated Then Return False
            Return Value.TryGetValue(id, obj)
        End Function

        Public Function IsDefined(id As String) As Boolean
            Return IsValueCreated AndAlso Value.ContainsKey(id)
        End Function

        Public Sub Undefine(id As String)
            Dim obj As T = Nothing
            If Not GetObject(id, obj) Then Return
            Value.Remove(id)
            Dim undefinable = TryCast(obj, IUndefinable)
            If undefinable IsNot Nothing AndAlso Context IsNot Nothing Then undefinable.Undefine(Context)
        End Sub

        ''' <summary>
        ''' The ids in order, separated by commas; Nothing when the map holds none.
        ''' </summary>
        Public Function GetDefined() As String
            If Not HasDefined() Then Return Nothing
            Return String.Join(",", Value.Keys.OrderBy(Function(id) id))
        End Function

        Public Function HasDefined() As Boolean
            Return IsValueCreated AndAlso Value.Count > 0
        End Function

    End Class

End Namespace
