' Binds named NHibernate query parameters with an explicit sized type. The type name is built as a
' string that TypeFactory.Basic resolves, and each helper returns the same query so calls can be
' chained.
Imports NHibernate
Imports NHibernate.Type

Namespace Extensions
   Public Module IQueryExtensions

#Region " Methods "

      <System.Runtime.CompilerServices.Extension()> _
      Public Function SetBinary(q As IQuery, name As String, val As Object, size As Integer) As IQuery
         Return q.SetParameter(name, val, TypeFactory.Basic(String.Format("binary({0})", size)))
      End Function

      <System.Runtime.CompilerServices.Extension()> _
      Public Function SetDecimal(q As IQuery, name As String, val As Object, precision As Integer, scale As Integer) As IQuery
         ' For example, precision 18 and scale 2 produce the type name "decimal(18,2)".
         Return q.SetParameter(name, val, TypeFactory.Basic(String.Format("decimal({0},{1})", precision, scale)))
      End Function

      <System.Runtime.CompilerServices.Extension()> _
      Public Function SetString(q As IQuery, name As String, val As Object, size As Integer) As IQuery
         Return q.SetParameter(name, val, TypeFactory.Basic(String.Format("string({0})", size)))
      End Function

#End Region

   End Module
End Namespace
