' Maps unary keywords to their factories, ignoring case, and holds only the factory for not, so
' NOT and Not match as well.
Namespace Expressions


  Friend NotInheritable Class UnaryOperatorMap
    Inherits Dictionary(Of String, UnaryOperatorFactory)


    Friend Sub New()

      MyBase.New(StringComparer.OrdinalIgnoreCase)

      Add(New OperatorNOT.Factory())

    End Sub


    Private Overloads Sub Add(factory As UnaryOperatorFactory)

      MyBase.Add(factory.Keyword, factory)

    End Sub

  End Class


End Namespace
