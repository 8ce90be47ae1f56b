' Evaluates its target sub-term while another entity is pushed as the entity context's current
' target, then pops it. The entity comes from an entity sub-term's integer id, from a "depth"
' attribute read as a number or as a custom id, or from a "url" attribute whose resolved text must
' be an integer.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class UseTerm
        Inherits TermProxy


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            ' With two sub-terms, the first yields the entity id and the second is the target;
            ' with one, the node's attributes choose the entity.
            If node.SubTerms.Count > 1 Then
                Entity = node.SubTerms(0)
                Target = node.SubTerms(1)
            Else
                Target = node.SubTerms(0)

                If node.Contains("url") Then
                    URL = node.GetString("url")

                Else
                    Dim value As Integer = 0
                    CustomID = node.GetString("depth")

                    ' A numeric depth such as "2" sets Depth, which wins in GetEntityID; text such
                    ' as "abc" leaves Depth Nothing and is used as a custom id.
                    If Integer.TryParse(CustomID, value) Then Me.Depth = value
                End If
            End If
        End Sub


        Public Overrides Function HasValue(ctx As Context) As Boolean
            Return GetEntityID(DirectCast(ctx, EntityContext)).HasValue
        End Function

        Protected Overrides Function GetTarget(ctx As Context) As Term
            Return Target
        End Function

        Protected Overrides Function Invoke(Of T)(ctx As Context, op As Func(Of Term, T)) As T
            Dim etx = DirectCast(ctx, EntityContext)

            ' GetEntityID must resolve here, since calling Value on an empty Integer? throws;
            ' HasValue lets callers check this first.
            etx.PushTarget(GetEntityID(etx).Value, 0)

            Try
                Return op.Invoke(GetTarget(ctx))

            Finally
                etx.PopTarget()
            End Try
        End Function

        Private Function GetEntityID(etx As EntityContext) As Integer?
            Dim ent As EntityBase = Nothing
            Dim id As Integer? = Nothing

            If Entity IsNot Nothing Then
                id = Entity.GetInteger(etx)

            ElseIf Depth IsNot Nothing Then
                ent = etx.GetEntity(etx.DAL.EntId, Depth.Value)

            ElseIf Not String.IsNullOrWhiteSpace(CustomID) Then
                ent = etx.GetEntity(etx.DAL.EntId, CustomID)

            Else
                Dim resolved = etx.ReplaceTag(Node, URL)

                If Not String.IsNullOrWhiteSpace(resolved) Then
                    Dim val As Integer = 0
                    ' A resolved URL that is blank gives no entity; any other non-integer text
                    ' fails the rule.
                    If Not Integer.TryParse(resolved, val) Then _
                        Throw New RuleException(Node, "URL does not resolve to an integer: [{0}]", resolved)

                    id = val
                End If
            End If

            ' An id from the entity term or the URL is confirmed by loading the entity, so an id
            ' with no matching entity also yields Nothing.
            If ent Is Nothing AndAlso id IsNot Nothing Then ent = etx.GetEntity(id.Value)

            If ent Is Nothing Then Return Nothing
            Return ent.Id
        End Function


        Private ReadOnly Entity As Term
        Private ReadOnly Target As Term

        Private ReadOnly Depth As Integer?
        Private ReadOnly CustomID As String

        Private ReadOnly URL As String


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New(
                "use",
                minSubTerms:=1, maxSubTerms:=2
            )
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New UseTerm(node)
            End Function
        End Class

    End Class
End Namespace
