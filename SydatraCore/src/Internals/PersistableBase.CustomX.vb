' Nested helper that runs CustomId lookups in HQL for any entity type. It names the entity by its
' short class name and binds the value as a non-Unicode string parameter.
Imports System.Text
Imports NHibernate

Namespace Internals
   Partial Public MustInherit Class PersistableBase(Of T As PersistableBase(Of T, IDT), IDT)

#Region " Internal Class: CustomX "

      Protected NotInheritable Class CustomX

#Region " Constructors "

         Private Sub New()
            MyBase.New
         End Sub

#End Region

#Region " Methods "

         ''' <summary>
         ''' Blank input returns False without a query. Otherwise it selects a constant for matching
         ''' rows, as in "select 1 from Product where CustomId = :id", and reports whether any came
         ''' back.
         ''' </summary>
         Public Shared Function Exists(Of XT)(customId As String) As Boolean
            If String.IsNullOrWhiteSpace(customId) Then
               Return False
            Else
               Dim sql As New StringBuilder
               sql.Append("select 1 from ")
               sql.Append(GetType(XT).Name)
               sql.Append(" where CustomId = :id")
               Return CreateQuery(sql.ToString, customId).
                  List(Of Integer).
                  Any()
            End If
         End Function

         ''' <summary>
         ''' UniqueResult returns the default of XT when no row matches and raises an error if
         ''' several do.
         ''' </summary>
         Public Shared Function Load(Of XT)(customId As String) As XT
            Dim sql As New StringBuilder
            sql.Append("from ")
            sql.Append(GetType(XT).Name)
            sql.Append(" where CustomId = :id")
            Return CreateQuery(sql.ToString, customId).
               UniqueResult(Of XT)
         End Function

         Private Shared Function CreateQuery(hql As String, customId As String) As IQuery
            Dim query As IQuery = CurrentSession.CreateQuery(hql, CacheRegion.MediumTerm)
            query.SetAnsiString("id", customId)
            Return query
         End Function

#End Region

      End Class

#End Region

   End Class
End Namespace
