' Cache column for entity references that turns each non-null value into an Integer and binds
' query parameters as NHibernate Int32.
Namespace Extensions.Cache


  Friend NotInheritable Class ColumnEntity
    Inherits Column

    Friend Sub New(col As EntityColumn)

      MyBase.New(col)

    End Sub


    Friend Overrides Function ImportObject(obj As Object) As Object

      ' Nothing is returned unchanged because CInt(Nothing) would give 0, which would look like a
      ' real id.
      If obj Is Nothing Then
        Return Nothing
      Else
        Return CInt(obj)
      End If

    End Function

    Friend Overrides Sub SetParameter(q As NHibernate.IQuery, name As String, obj As Object)

      q.SetParameter(name, obj, NHibernate.NHibernateUtil.Int32)

    End Sub

  End Class


End Namespace
