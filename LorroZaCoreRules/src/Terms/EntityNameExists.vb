' Checks whether the rule entity's name is shared with other stored entities by counting matches
' through named queries. The "target" attribute sets the scope: blank limits the count to the
' entity's own type, "*" counts all types, and any other value is read as a comma-separated list
' of types. Each Exists overload binds the name, and the types where needed, then calls SetStatus
' before running the count.
Imports Sydatra.Core.Extensions
Imports Sydatra.Data
Imports Sydatra.Rules.Internals
Imports NHibernate

Namespace Terms

    Partial Friend NotInheritable Class EntityNameExists
        Inherits BooleanTerm

#Region " Factory "

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ent-name-exists", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityNameExists(node)
            End Function

        End Class

#End Region

        Private ReadOnly Active As Boolean
        Private ReadOnly TargetTypes As String

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            Me.Active = node.GetBoolean("active", False)
            ' Without a "target" attribute TargetTypes stays Nothing, which takes the blank branch
            ' in GetBoolean.
            If node.Contains("target") Then Me.TargetTypes = node.GetString("target")
        End Sub

        Public Overrides Function GetBoolean(ctx As Sydatra.Rules.Context) As Boolean?
            Dim ent = DirectCast(ctx, EntityContext).GetEntity(Me.Node, True)
            ' No entity gives Nothing, leaving the result unknown.
            If ent Is Nothing Then Return Nothing

            If String.IsNullOrWhiteSpace(Me.TargetTypes) Then
                ' Match name and type
                Return Me.Exists(ent.Name, ent.Type.CustomId)

            ElseIf Me.TargetTypes.Equals("*") Then
                ' Match name only
                Return Me.Exists(ent.Name)

            Else
                ' Match name and list of types
                Return Me.Exists(ent.Name, Me.TargetTypes.Splitter(","c))

            End If
        End Function

        Private Function Exists(name As String) As Boolean
            Dim query As IQuery = CurrentSession.GetQuery("EntityExists.CountAll")
            query.SetString("name", name)
            SetStatus(query)
            ' The count must exceed one, so a name found on exactly one entity gives False and on
            ' two gives True; the other overloads use the same test.
            Return (query.UniqueResult(Of Long)() > 1)
        End Function

        Private Function Exists(name As String, type As String) As Boolean
            Dim query As IQuery = CurrentSession.GetQuery("EntityExists.CountType")
            query.SetString("name", name)
            query.SetString("type", type)
            SetStatus(query)
            Return (query.UniqueResult(Of Long)() > 1)
        End Function

        Private Function Exists(name As String, types As IEnumerable(Of String)) As Boolean
            Dim query As IQuery = CurrentSession.GetQuery("EntityExists.CountTypes")
            query.SetString("name", name)
            ' The values split from TargetTypes are bound as one list parameter.
            query.SetParameterList("types", types)
            SetStatus(query)
            Return (query.UniqueResult(Of Long)() > 1)
        End Function

    End Class

End Namespace
