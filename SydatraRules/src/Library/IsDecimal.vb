' Rule term that checks whether the string from its single sub-term parses as a Decimal. It yields
' True or False but never Nothing.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class IsDecimal
    Inherits BooleanTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("is-decimal", 1, 1)
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New IsDecimal(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
        Dim value As String = Node.SubTerms(0).GetString(ctx)
        Dim result As Decimal
        ' Decimal.TryParse uses the current culture's separators, so "1,5" is accepted where the
        ' comma is the decimal mark. A Nothing string gives False.
        Return Decimal.TryParse(value, result)
    End Function

End Class
End Namespace
