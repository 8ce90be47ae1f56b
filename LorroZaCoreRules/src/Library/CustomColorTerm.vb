' Resolves a custom theme color ID, taken from an optional "id" sub-term or else from the node's
' own ID, into a CSS var() reference, and raises a rule error when the theme defines no such
' custom color.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Themes

Namespace Library
Friend NotInheritable Class CustomColorTerm
    Inherits StringTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("theme-custom", 0, 1)
            RegisterStringTerm("id")
        End Sub

        Public Overrides Function Create(node As TreeNode) As Term
            Return New CustomColorTerm(node)
        End Function
    End Class

    Private ReadOnly ID As String
    Private ReadOnly IDTerm As Term

    Private Sub New(node As TreeNode)
        MyBase.New(node)

        ' Only one of ID and IDTerm is ever set; GetID receives both and uses whichever applies.
        IDTerm = node.GetTerm("id", False)
        If IDTerm Is Nothing Then
            ID = node.GetID
        End If
    End Sub

    Protected Overrides Function GetStringValue(ctx As Context) As String
        Dim colorID = DirectCast(ctx, EntityContext).GetID(Node, ID, IDTerm)

        Dim cssVariableName = ThemeColor.CUSTOM_PREFIX & colorID
        ' The lookup uses the full prefixed name, so the dictionary keys must include
        ' CUSTOM_PREFIX.
        If Not ThemeColors.GetCustomColors().ContainsKey(cssVariableName) Then Throw New RuleException(Node, "Custom color not found.")

        Return $"var(--{cssVariableName})"
    End Function

End Class
End Namespace
