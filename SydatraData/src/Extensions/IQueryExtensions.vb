' Binds named parameters on an NHibernate query with an explicit length, precision or scale: each
' function formats a type name, resolves it through TypeFactory.Basic, and returns the query from
' SetParameter so calls can be chained.
Imports NHibernate

Namespace Extensions

    Public Module IQueryExtensions

        Public Function SetBinary(ByVal q As IQuery, ByVal name As String, ByVal val As Object, ByVal size As Int32) As IQuery
            Return q.SetParameter(name, val, NHibernate.Type.TypeFactory.Basic(String.Format("binary({0})", size)))
        End Function

        Public Function SetDecimal(ByVal q As IQuery, ByVal name As String, ByVal val As Object, ByVal precision As Int32, ByVal scale As Int32) As IQuery
            ' For example, precision 10 and scale 2 produce the type name "decimal(10,2)".
            Return q.SetParameter(name, val, NHibernate.Type.TypeFactory.Basic(String.Format("decimal({0},{1})", precision, scale)))
        End Function

        Public Function SetString(ByVal q As IQuery, ByVal name As String, ByVal val As Object, ByVal size As Int32) As IQuery
            Return q.SetParameter(name, val, NHibernate.Type.TypeFactory.Basic(String.Format("string({0})", size)))
        End Function

    End Module

End Namespace
