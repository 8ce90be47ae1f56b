' Rule term that checks whether the string from its single sub-term can be parsed as a date. It
' yields True or False but never Nothing.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class IsDate
    Inherits BooleanTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("is-date", 1, 1)
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New IsDate(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
        Dim value As String = Node.SubTerms(0).GetString(ctx)
        Dim result As Date
        ' Date.TryParse follows the current culture, so "13/01" may pass under one culture and
        ' fail under another. A Nothing string gives False.
        Return Date.TryParse(value, result)
    End Function

End Class
End Namespace
