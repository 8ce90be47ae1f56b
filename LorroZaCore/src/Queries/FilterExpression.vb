' Base for every filter: ToSQL emits a predicate and SetParameters binds its values, both
' numbering from one shared index.
Imports NHibernate

Namespace Queries

    Public MustInherit Class FilterExpression

        Friend MustOverride Sub SetParameters(ByVal q As IQuery, ByRef index As Integer)
        Friend MustOverride Function ToSQL(ByVal q As Query, ByRef index As Integer) As String

        Friend Overridable ReadOnly Property JoinIDs As New List(Of String)

    End Class

End Namespace
