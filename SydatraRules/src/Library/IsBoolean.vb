' Rule term that tests whether the string from its single sub-term parses as a Boolean. It returns
' True or False and never Nothing.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class IsBoolean
    Inherits BooleanTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("is-bool", 1, 1)
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New IsBoolean(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
        Dim value As String = Node.SubTerms(0).GetString(ctx)
        Dim result As Boolean
        ' Boolean.TryParse accepts "True" or "False" in any case. A Nothing string simply yields
        ' False, and the parsed value is discarded.
        Return Boolean.TryParse(value, result)
    End Function

End Class
End Namespace
