' A rule action that evaluates each of its terms in order and appends each resulting string to the
' entity context's active rules report. Running it outside a report raises a RuleException rather
' than discarding the text.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class ReportAppend
    Inherits ActionBase

    '    ========================================================================
    '       Model: report-append (...)
    '
    ' Published: v6.1.39
    ' Last Update: v6.1.52
    ' ========================================================================

#Region "Constructor"

    Private Sub New(node As TreeNode)
        MyBase.New(node)
    End Sub

#End Region

#Region "Action Overrides"

    Protected Overrides Function Execute(ctx As Context) As Control
        Dim ectx As EntityContext = DirectCast(ctx, EntityContext)

        ' The check comes before the loop, so no term is evaluated at all when no report is
        ' active.
        If Not ectx.IsReport Then
            Throw New RuleException(Node, "({0}) requires an active rules report.", Keyword)
        End If

        For Each term As Term In Node.SubTerms
            ' Values are appended in node order and passed as they are, including a Nothing or
            ' blank result.
            ectx.ReportAppend(term.GetString(ctx))
        Next

        Return Control.Continue
    End Function

#End Region

#Region "Inner Classes"

    Friend NotInheritable Class Factory
        Inherits ActionFactory

        Friend Sub New()
            ' At least one term is required. Int32.MaxValue means that in practice there is no
            ' upper limit.
            MyBase.New("report-append", 1, Int32.MaxValue)
        End Sub

        Public Overrides Function Create(node As TreeNode) As Action
            Return New ReportAppend(node)
        End Function
    End Class

#End Region

End Class
End Namespace
