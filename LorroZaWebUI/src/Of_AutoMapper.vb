Imports System.Reflection
Imports System.Linq.Expressions
Imports AutoMapper

Public Module Of_AutoMapper

    ''' <summary>
    ''' Used to associate a Mapping Action when a source property is mapped to an attribute on the
    ''' destination object.
    ''' </summary>
    ''' <typeparam name="TSource">source model</typeparam>
    ''' <typeparam name="TDestination">destination model (asserted that it is IHasAttributes)</typeparam>
    ''' <param name="sourceMember">Lambda for source property</param>
    Public Function ToAttribute(Of TSource, TDestination As Services.Canvas.IHasAttributes)(expression As IMappingExpression(Of TSource, TDestination), sourceMember As Expression(Of Func(Of TSource, Object))) As IMappingExpression(Of TSource, TDestination)
        Dim name = GetPropertyName(sourceMember)
        Dim map = Mapper.FindTypeMapFor(GetType(TSource), GetType(TDestination))
        ' The property name is captured once. Each run of the map then creates a new
        ' MapToAttribute and writes just that one property. The action is attached to the type
        ' map already registered for this pair.
        map.AddAfterMapAction(Sub(source, destination) MapToAttribute(Of TSource, TDestination).GetMapper().Process(name, DirectCast(source, TSource), DirectCast(destination, TDestination)))
        Return expression
    End Function

    Private Function GetPropertyName(Of TSource)(exp As Expression(Of Func(Of TSource, Object))) As String
        Dim member As MemberExpression
        member = TryCast(exp.Body, MemberExpression)
        If member Is Nothing Then
            ' A value-type property is boxed to Object, so the body arrives as a Convert node
            ' wrapping the member access. It is unwrapped here before the name is read.
            Dim unary = DirectCast(exp.Body, UnaryExpression)
            member = TryCast(unary.Operand, MemberExpression)
        End If
        Return member.Member.Name
    End Function
End Module
