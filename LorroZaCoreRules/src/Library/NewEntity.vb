' Rule action that creates one entity and then runs its body with the new entity's ID. The type is
' evaluated and checked first, then the parent is resolved, so a bad type or missing parent fails
' before anything is created. The new entity gets its ACL seeded from the parent and the creator
' before it is attached to the parent and the session is flushed.
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core.Security

Namespace Library
  Friend NotInheritable Class NewEntity
    Inherits ActionBase

    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()

        MyBase.New("new-entity", 1, 2, 0, Integer.MaxValue)

        RegisterStringTerm("type")
        RegisterLocalTerm("parent", Nothing)

        OnlyLocalTerms = True

      End Sub

      Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Action
        Return New NewEntity(node)
      End Function

    End Class

    Private ReadOnly TypeTerm As Term
    Private ReadOnly ParentTerm As Term

    ''' <summary>
    ''' "type" is fetched as required and "parent" as optional.
    ''' </summary>
    Private Sub New(node As TreeNode)

      MyBase.New(node)
      TypeTerm = node.GetTerm("type", True)
      ParentTerm = node.GetTerm("parent", False)

    End Sub

    Protected Overrides Function Execute(ctx As Context) As Control

      Dim etx = DirectCast(ctx, EntityContext)
      Dim entType = GetEntityType(ctx)
      Dim parent = GetParent(etx, entType)
      ' The name is built from the type, so a type named "Task" yields "New Task".
      Dim ent = entType.CreateEntity(String.Format("New {0}", entType.Name))

      SetSecurity(ent, parent)
      If parent IsNot Nothing Then parent.Components.Add(ent)
      ' The session is flushed after the entity, its ACL and its parent link are set, and before
      ' the body runs with the new ID.
      CurrentSession.Flush()

      Return etx.ExecuteUsing(Node, ent.Id, 0)

    End Function

    Private Function GetEntityType(ctx As Context) As EntityType

      Dim typeId = TypeTerm.GetString(ctx)
      ' A blank or whitespace type value is rejected before any lookup.
      If String.IsNullOrWhiteSpace(typeId) Then Throw New RuleException(TypeTerm.Node, "Entity Type is required.")

      Dim entType = ElementWithCustomId(Of EntityType, Integer).Load(typeId)
      If entType Is Nothing Then Throw New RuleException(TypeTerm.Node, "Entity Type not found: {0}", typeId)

      Return entType

    End Function

    ''' <summary>
    ''' A parent term giving a number must resolve to an existing entity. A term giving no value is
    ''' accepted only for root types. The final check also catches a non-root type with no parent
    ''' term at all; a root type without a parent returns Nothing.
    ''' </summary>
    Private Function GetParent(etx As EntityContext, entType As EntityType) As EntityBase

      Dim parent As EntityBase = Nothing

      If ParentTerm IsNot Nothing Then

        Dim parentId = ParentTerm.GetInteger(etx)

        If parentId.HasValue Then

          parent = etx.GetEntity(parentId.Value)
          If parent Is Nothing Then Throw New RuleException(ParentTerm.Node, "Parent ID not found: {0}", parentId)

        Else

          If Not entType.IsRoot Then Throw New RuleException(ParentTerm.Node, "Parent is required for non-root entities.")

        End If

      End If

      If (parent Is Nothing) AndAlso (Not entType.IsRoot) Then Throw New RuleException(Node, "Parent is required for non-root entities.")
      Return parent

    End Function

    ''' <summary>
    ''' Only securable types get entries. When the type copies parent security, a parent entry is
    ''' copied if the type's ACL lists its identity or if that entry's ACL is Exclusive. The current
    ''' user is then added with the type's creator rights when the type asks for it.
    ''' </summary>
    Private Sub SetSecurity(ent As EntityBase, parent As EntityBase)

      If ent.Type.IsSecurable Then

        If ent.Type.IsParentSecurityCopied AndAlso (parent IsNot Nothing) Then

          For Each pAce In parent.ACL

            If ent.Type.ACL.Contains(pAce.Identity) Then
              ent.ACL.Add(pAce.Identity, pAce.Allowed, pAce.Denied)
            ElseIf pAce.ACL.Type = ACLType.Exclusive Then
              ent.ACL.Add(pAce.Identity, pAce.Allowed, pAce.Denied)
            End If

          Next

        End If

        If ent.Type.IsCreatorAdded Then
          Dim currentUser = User.GetCurrentUser()
          ent.ACL.Add(currentUser, ent.Type.CreatorAllowed, ent.Type.CreatorDenied)
        End If

      End If

    End Sub

  End Class
End Namespace
