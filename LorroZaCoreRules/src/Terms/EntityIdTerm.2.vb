' Provides a rule term whose integer value is the Id of the entity the context resolves for this
' term's node, or 0 when none resolves. HasValue repeats the same lookup so callers can tell a
' real Id from that fallback. Both methods require an EntityContext.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core

Namespace Terms

  Friend NotInheritable Class EntityIdTerm

    Inherits IntegerTerm


    Private Sub New(node As TermNode)

      MyBase.New(node)

    End Sub


    Public Overrides Function GetInteger(ctx As Context) As Integer

      Dim entity = CType(ctx, EntityContext).GetEntity(Node, True)

      If entity Is Nothing Then
        Return 0
      Else
        Return entity.Id
      End If

    End Function


    Public Overrides Function HasValue(ctx As Context) As Boolean

      If CType(ctx, EntityContext).GetEntity(Node, True) Is Nothing Then
        Return False
      Else
        Return True
      End If

    End Function


    Friend NotInheritable Class Factory

      Inherits TermFactory


      Friend Sub New()

        ' Registers the term under both ent-id and parent-id, so either name builds the same term.
        MyBase.New(New String() {"ent-id", "parent-id"}, 0, 0)

      End Sub

      Public Overrides Function Create(node As TermNode) As Term
        Return New EntityIdTerm(node)
      End Function

    End Class

  End Class

End Namespace
