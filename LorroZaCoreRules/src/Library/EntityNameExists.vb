' Boolean rule term that tests whether another entity shares the chosen entity's name, using named
' queries on the current data session. Options read once from the node set the scope. "parent"
' limits the search to the entity's parent. "target" picks the types to search: blank means the
' entity's own type, "*" means all types, and a comma list means those types. The three Exists
' overloads match these three target cases, and each one picks a parent or non-parent query.
Imports Sydatra.Core.Extensions
Imports Sydatra.Data
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports NHibernate
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core

Namespace Library

    Partial Friend NotInheritable Class EntityNameExists
        Inherits BooleanTerm

        Private ReadOnly Active As Boolean
        Private ReadOnly Parent As Boolean
        ''' <summary>
        ''' Holds the raw target text, which is split again on every evaluation.
        ''' </summary>
        Private ReadOnly TargetTypes As String

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            Active = node.GetBoolean("active", False)
            Parent = node.GetBoolean("parent", False)
            If node.Contains("target") Then
                TargetTypes = node.GetString("target")
                If Not String.IsNullOrWhiteSpace(TargetTypes) Then
                    ' Each comma-separated type must already exist, so a misspelled type fails
                    ' when the rule is built.
                    For Each t In TargetTypes.Splitter(","c)
                        If Not EntityType.Exists(t) Then Throw New RuleException(node, "Entity Type not found: {0}", t)
                    Next
                End If
            End If
        End Sub

        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Dim entity As EntityBase = DirectCast(ctx, EntityContext).GetEntity(MyBase.Node)
            If entity Is Nothing Then Return Nothing
            ' Without the parent option the id is Nothing, which selects the queries that have no
            ' parent filter.
            Dim parentID As Integer? = If(Parent, entity.GetParentID, Nothing)
            If String.IsNullOrWhiteSpace(TargetTypes) Then
                'Same type
                Return Exists(entity.Name, parentID, entity.Type.CustomId)
            ElseIf TargetTypes.Equals("*") Then
                'All types
                Return Exists(entity.Name, parentID)
            Else
                'Specific types
                Return Exists(entity.Name, parentID, TargetTypes.Splitter(","c))
            End If
        End Function

        Private Function Exists(name As String, parentID As Integer?) As Boolean
            Dim q As IQuery
            If parentID.HasValue Then
                q = CurrentSession.GetQuery("EntityNameExists.CountAllInParent").SetString("name", name).SetInt32("parent", parentID.Value)
            Else
                q = CurrentSession.GetQuery("EntityNameExists.CountAll").SetString("name", name)
            End If
            ' True only when the query counts at least two matching rows; a single match gives
            ' False.
            Return q.Count > 1
        End Function

        Private Function Exists(name As String, parentID As Integer?, type As String) As Boolean
            Dim q As IQuery
            If parentID.HasValue Then
                q = CurrentSession.GetQuery("EntityNameExists.CountTypeInParent").SetString("name", name).SetInt32("parent", parentID.Value).SetString("type", type)
            Else
                q = CurrentSession.GetQuery("EntityNameExists.CountType").SetString("name", name).SetString("type", type)
            End If
            Return q.Count > 1
        End Function

        Private Function Exists(name As String, parentID As Integer?, types As IEnumerable(Of String)) As Boolean
            Dim q As IQuery
            If parentID.HasValue Then
                ' The type list is bound as a parameter list, with the split sequence cast to the
                ' non-generic IEnumerable for that call.
                q = CurrentSession.GetQuery("EntityNameExists.CountTypesInParent").SetString("name", name).SetInt32("parent", parentID.Value).SetParameterList("types", DirectCast(types, IEnumerable))
            Else
                q = CurrentSession.GetQuery("EntityNameExists.CountTypes").SetString("name", name).SetParameterList("types", DirectCast(types, IEnumerable))
            End If
            Return q.Count > 1
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ent-name-exists", 0, 1)
                RegisterStringTerm("depth")
                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Term
                Return New EntityNameExists(node)
            End Function

        End Class

    End Class

End Namespace
