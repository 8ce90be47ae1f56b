' Creates a new entity of a given type, optionally under a parent, then runs the child block with
' the new entity as the target. Execute resolves the type, then the parent, which a non-root type
' requires. It then creates the entity, applies security from the type and parent, attaches it to
' the parent, and flushes the session before pushing the new id.
Imports Sydatra.Data.Entities
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Security

Namespace Actions

	''' <summary>
	''' <para>Magic Name(s): </para>
	''' <list type="bullet">
	''' <item><description>new-entity</description></item>
	''' </list>
	''' <para>Alt-Name(s):</para>
	''' <list type="bullet">
	'''	<item><description>type</description></item>
	'''	<item><description>parent</description></item>
	''' </list>
	''' <para>Attribute(s):</para>
	''' <list type="bullet">
	'''		<item><term>type</term><description><see cref="String">text</see> description</description></item>
	'''		<item><term>parent</term><description>Any Value Type description</description></item>
	'''	</list>
	''' </summary>
	Friend NotInheritable Class NewEntity
		Inherits Internals.ActionBase

		Private Sub New(ByVal node As Internals.TreeNode)
			MyBase.New(node)

			TypeTerm = node.GetTerm("type", True)
			ParentTerm = node.GetTerm("parent", False)
		End Sub

		Private ReadOnly TypeTerm As Internals.Term
		Private ReadOnly ParentTerm As Internals.Term


		Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control

			Dim etx As EntityContext = DirectCast(ctx, EntityContext)
			Dim entType As EntityType = GetEntityType(ctx)
			Dim parent As EntityBase = GetParent(etx, entType)
			' For a type named Invoice, the entity is named "New Invoice".
			Dim [entity] As EntityBase = entType.CreateEntity($"New {entType.Name}")
			' Security is applied before the entity is added to the parent's components and before
			' the session flush.
			SetSecurity([entity], parent)
			If parent IsNot Nothing Then
				parent.Components.Add([entity])
			End If
			Sydatra.Data.CurrentSession.Flush()

			' The Finally block flushes the entity's data and pops the target even when the block
			' throws, which keeps the push and pop paired. The block's control result is returned
			' as is, without ConsumeBreak.
			etx.PushTarget([entity].Id, Nothing)
			Try
				Return ctx.ExecuteBlock(Node)
			Finally
				etx.DAL.Flush([entity].Id)
				etx.PopTarget()
			End Try
		End Function

		Private Function GetEntityType(ByVal ctx As Context) As EntityType
			Dim typeID As String = TypeTerm.GetString(ctx)
			If String.IsNullOrWhiteSpace(typeID) Then
				Throw New RuleException(TypeTerm.Node, "Entity Type is required.")
			End If
			Dim entType As EntityType = ElementWithCustomId(Of EntityType, Integer).Load(typeID)
			If entType Is Nothing Then
				Throw New RuleException(TypeTerm.Node, "Entity Type not found: {0}", typeID)
			End If
			Return entType
		End Function

		''' <summary>
		''' A parent term yielding an id that matches no entity is an error. A term yielding no
		''' value, or no term at all, leaves parent as Nothing, which is allowed only for root
		''' types. Root types may still receive a parent.
		''' </summary>
		Private Function GetParent(etx As EntityContext, entType As EntityType) As EntityBase
			Dim parent As EntityBase = Nothing

			If (ParentTerm IsNot Nothing) Then
				Dim parentID As Integer? = ParentTerm.GetInteger(etx)

				If parentID.HasValue Then
					parent = etx.GetEntity(parentID.Value)
					If parent Is Nothing Then
						Throw New RuleException(ParentTerm.Node, "Parent ID not found: {0}", parentID)
					End If
				ElseIf Not entType.IsRoot Then
					Throw New RuleException(ParentTerm.Node, "Parent is required for non-root entities.")
				End If
			End If

			If parent Is Nothing AndAlso Not entType.IsRoot Then
				Throw New RuleException(Node, "Parent is required for non-root entities.")
			End If

			Return parent
		End Function

		Private Sub SetSecurity(ent As EntityBase, parent As EntityBase)
			If ent.Type.IsSecurable Then
				' Parent entries are copied only when the type asks for it and a parent exists. An
				' entry is copied when its identity is in the type's ACL, or when the ACL it
				' belongs to is of type AllowList.
				If ent.Type.IsParentSecurityCopied AndAlso parent IsNot Nothing Then
					For Each p As Security.ACE In parent.ACL
						If ent.Type.ACL.Contains(p.Identity) Then
							ent.ACL.Add(p.Identity, p.Allowed, p.Denied)
						ElseIf p.ACL.Type = ACLType.AllowList Then
							ent.ACL.Add(p.Identity, p.Allowed, p.Denied)
						End If
					Next p
				End If
				' The current user is then added with the type's creator rights, after any copied
				' entries.
				If ent.Type.IsCreatorAdded Then
					Dim creator As User = User.GetCurrentUser()
					ent.ACL.Add(creator, ent.Type.CreatorAllowed, ent.Type.CreatorDenied)
				End If
			End If
		End Sub


		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("new-entity", 1, 2, 0, Int32.MaxValue)

				RegisterStringTerm("type")
				RegisterLocalTerm("parent", Nothing)
			End Sub

			Public Overrides Function Create(ByVal node As Internals.TreeNode) As Internals.Action
				Return New NewEntity(node)
			End Function

		End Class

	End Class

End Namespace
