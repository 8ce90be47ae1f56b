Imports System.Runtime.CompilerServices
Imports AutoMapper

Public Module MappingExtensions

    ''' <summary>
    ''' Ignores the destination members that the source has no member for, so the map is valid
    ''' with them left unmapped.
    ''' </summary>
    <Extension()>
    Public Function IgnoreNonExistingMembers(Of TSource, TDestination)(expression As IMappingExpression(Of TSource, TDestination)) As IMappingExpression(Of TSource, TDestination)
        For Each name In Mapper.FindTypeMapFor(Of TSource, TDestination)().GetUnmappedPropertyNames()
            expression.ForMember(name, Sub(opt) opt.Ignore())
        Next

        Return expression
    End Function

End Module
