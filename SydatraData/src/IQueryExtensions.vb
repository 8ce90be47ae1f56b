Imports NHibernate
Imports NHibernate.Type
Imports NHibernate.Transform

''' <summary>
''' Shorthand extensions over NHibernate IQuery. Each returns the query or its result, so calls
''' can be chained.
''' </summary>
Public Module IQueryExtensions

    ''' <summary>
    ''' The query must select one value convertible to Long, such as an HQL count. If more than one
    ''' row comes back, UniqueResult throws.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function Count(ByVal q As IQuery) As Long
        Return q.UniqueResult(Of Long)
    End Function

    ''' <summary>
    ''' This is for update or delete statements and returns the number of affected rows.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function Execute(ByVal q As IQuery) As Integer
        Return q.ExecuteUpdate
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function Exists(ByVal q As IQuery) As Boolean
        ' Only one row is fetched, and it is read as a nullable Integer. No row gives Nothing, so
        ' the result is False; a selected null also gives False.
        Return q.SetMaxResults(1).UniqueResult(Of Integer?).HasValue
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function First(Of T As Class)(ByVal q As IQuery) As T
        ' The Class constraint lets an empty result come back as Nothing.
        Return q.SetMaxResults(1).UniqueResult(Of T)
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function Result(Of T)(ByVal q As IQuery) As T
        Return q.UniqueResult(Of T)
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function SetBinary(ByVal q As IQuery, ByVal name As String, ByVal val As Object, ByVal size As Integer) As IQuery
        ' The type name is built with its length, so size 16 resolves
        ' TypeFactory.Basic("binary(16)"). SetString works the same way, so size 50 gives
        ' "string(50)".
        Return q.SetParameter(name, val, TypeFactory.Basic(String.Format("binary({0})", size)))
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function SetDecimal(ByVal q As IQuery, ByVal name As String, ByVal val As Object, ByVal precision As Integer, ByVal scale As Integer) As IQuery
        ' Precision 10 and scale 2 give "decimal(10,2)".
        Return q.SetParameter(name, val, TypeFactory.Basic(String.Format("decimal({0},{1})", precision, scale)))
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function SetString(ByVal q As IQuery, ByVal name As String, ByVal val As Object, ByVal size As Integer) As IQuery
        Return q.SetParameter(name, val, TypeFactory.Basic(String.Format("string({0})", size)))
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function Transform(Of T)(ByVal q As IQuery) As IQuery
        ' AliasToBean fills each result object by matching column aliases to properties of T. The
        ' same query is returned for chaining.
        Return q.SetResultTransformer(Transformers.AliasToBean(Of T))
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function TransList(Of T)(ByVal q As IQuery) As IList(Of T)
        ' Transform must be applied before listing, so that each row comes back as a T rather than
        ' an object array.
        Return q.Transform(Of T).List(Of T)
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function TransResult(Of T)(ByVal q As IQuery) As T
        Return q.Transform(Of T).UniqueResult(Of T)
    End Function

End Module
