' Maps function names to their factories, ignoring case, and registers the IsAdmin and IsMember
' factories under each one's own keyword.
Namespace Expressions


  Friend NotInheritable Class FunctionMap
    Inherits Dictionary(Of String, FunctionFactory)


    Friend Sub New()

      MyBase.New(StringComparer.OrdinalIgnoreCase)

      Add(New IsAdmin.Factory())
      Add(New IsMember.Factory())

    End Sub

    ''' <summary>
    ''' A repeated keyword would make Dictionary.Add throw while the map is being built.
    ''' </summary>
    Private Overloads Sub Add(factory As FunctionFactory)

      MyBase.Add(factory.Keyword, factory)

    End Sub

  End Class


End Namespace
