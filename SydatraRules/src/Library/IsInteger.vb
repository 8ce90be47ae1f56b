' Rule term that reports whether the string from its single sub-term parses as an Integer,
' returning only True or False.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class IsInteger
    Inherits BooleanTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("is-int", 1, 1)
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New IsInteger(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
        Dim value As String = Node.SubTerms(0).GetString(ctx)
        Dim result As Integer
        ' Calls a TryParse extension on the String value with an Integer result variable. The
        ' parsed number is discarded and only the success flag is returned.
        Return value.TryParse(result)
    End Function

End Class
End Namespace
