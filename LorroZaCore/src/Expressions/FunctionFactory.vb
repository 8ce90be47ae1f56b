' Base for factories that build function nodes; the keyword given at construction is the key
' FunctionMap stores the factory under.
Namespace Expressions


  Friend MustInherit Class FunctionFactory

    Friend ReadOnly Property Keyword As String


    Protected Sub New(keyword As String)

      Me.Keyword = keyword

    End Sub

    Friend MustOverride Function Create(
        keyword As String, parameter As String, validate As Boolean) As FunctionNode

  End Class


End Namespace
