Imports NHibernate
Imports Sydatra.Data
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Actions

    ''' <summary>
    ''' Rule action that formats its node's sub-terms into one SQL statement and runs it on the
    ''' current NHibernate session, with the nested Factory building it from tree nodes under the
    ''' "sql-exec" name.
    ''' </summary>
    Friend NotInheritable Class [ExecuteSQL]
        Inherits ActionBase

        ''' <summary>
        ''' Private, so instances come only through the nested Factory's Create.
        ''' </summary>
        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control
            ' All sub-terms are formatted into a single statement string and run as a non-query.
            ' The affected-row count is discarded.
            Dim sql = ctx.Format(Me.Node, Me.Node.SubTerms)

            Dim db = CurrentSession.CreateSQLQuery(sql, False)
            ' Any error raised while running the statement propagates out of Execute, since
            ' nothing here catches it.
            db.ExecuteUpdate()

            Return Control.None
        End Function

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("sql-exec", 1, Integer.MaxValue, 0, 0)
                Me.IsRestricted = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New [ExecuteSQL](node)
            End Function

        End Class

    End Class

End Namespace
