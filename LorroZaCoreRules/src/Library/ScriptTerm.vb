' A rule term that names a rule script and yields that name unchanged. The name is fixed when the
' node is parsed and is checked against RuleScript at that point, so a missing script fails when
' the rule is built rather than when it runs.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals


Namespace Library
Friend NotInheritable Class ScriptTerm
    Inherits StringTerm

    '    ========================================================================
    '       Model: script ({name})
    '
    '   Returns: The script name.
    ' Last Update: v6.1.52
    ' ========================================================================

#Region "Private Members"

    Private ReadOnly Name As String

#End Region

#Region "Constructor"

    Private Sub New(node As TreeNode)
        MyBase.New(node)

        Name = node.GetName

        ' Validation happens once per node; GetStringValue does not check again, so it relies on
        ' this check.
        If Not RuleScript.Exists(Name) Then Throw New RuleException(node, "Script '{0}' not found.", Name)
    End Sub

#End Region

#Region "Term Overrides"

    Protected Overrides Function GetStringValue(ctx As Context) As String
        ' The context is ignored, and every evaluation returns the same string.
        Return Name
    End Function

#End Region

#Region "Inner Classes"

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("script", 0, 0)
        End Sub

        Public Overrides Function Create(node As TreeNode) As Term
            Return New ScriptTerm(node)
        End Function
    End Class

#End Region

End Class
End Namespace
