' A rule term that returns the current content of the entity context's active rules report. It
' takes no terms and fails with a RuleException when no report is active.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class ReportContent
    Inherits StringTerm

    '    ========================================================================
    '       Model: report-content ()
    '
    '   Published: v6.1.39
    ' Last Update: v6.1.52
    ' ========================================================================

#Region "Constructor"

    Private Sub New(node As TreeNode)
        MyBase.New(node)
    End Sub

#End Region

#Region "Term Overrides"

    Protected Overrides Function GetStringValue(ctx As Context) As String
        Dim ectx As EntityContext = DirectCast(ctx, EntityContext)

        ' The exception is raised against this node and names the keyword, so the rule author can
        ' see which term needed a report.
        If Not ectx.IsReport Then
            Throw New RuleException(Node, "({0}) requires an active rules report.", Keyword)
        End If

        ' The report is read at evaluation time, so the result depends on what the report holds
        ' when this term runs.
        Return ectx.GetReport
    End Function

#End Region

#Region "Inner Classes"

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("report-content", 0, 0)
        End Sub

        Public Overrides Function Create(node As TreeNode) As Term
            Return New ReportContent(node)
        End Function
    End Class

#End Region

End Class
End Namespace
