' Returns the icon of a process key on the resolved entity: either the process's current Key or,
' when the node asks for the old value, its PreviousKey. A missing entity, process or key yields
' Nothing.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals

Namespace Library

    Friend NotInheritable Class KeyIconTerm
        Inherits StringTerm

        Private ReadOnly OldValue As Boolean

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            ' The choice between the old and current key is fixed when the term is built, so one
            ' instance always reads the same key.
            OldValue = node.UseOldValue
        End Sub

        '''<inheritdoc/>
        Protected Overrides Function GetStringValue(ByVal ctx As Context) As String
            Dim ent As EntityBase = CType(ctx, EntityContext).GetEntity(Node)

            If ent Is Nothing Then Return Nothing

            Dim procFlow As EntityProcess = ent.Process

            If procFlow Is Nothing Then Return Nothing

            Dim key As Processes.ProcessKey

            ' Unlike the proc-key-icon value in EntityContext.Value, which reads only the current
            ' key, this term can read PreviousKey.
            If OldValue Then
                key = procFlow.PreviousKey
            Else
                key = procFlow.Key
            End If

            If key Is Nothing Then Return Nothing

            Return key.Icon
        End Function


        '''<summary>
        ''' Factory for the KeyIconTerm
        '''</summary>
        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("proc-key-icon", 0, 1)
                RegisterStringTerm("depth")
                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New KeyIconTerm(node)
            End Function

        End Class

    End Class

End Namespace
