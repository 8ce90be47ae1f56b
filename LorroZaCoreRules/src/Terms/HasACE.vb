' Tests whether an access-control entry exists for an identity on the current entity. It can also
' test whether the entry's allowed and denied bits satisfy given masks. The node's settings are
' read once at construction, while allow and deny can also be terms resolved on each evaluation.
' The result is Nothing when there is no entity or no entry, so a missing entry stays distinct
' from a failed match.
Imports Sydatra.Data
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Security

Namespace Terms

	Friend NotInheritable Class HasACE
		Inherits BooleanTerm

		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term
		Private ReadOnly Allow As Integer?
		Private ReadOnly AllowTerm As Term
		Private ReadOnly Deny As Integer?
		Private ReadOnly DenyTerm As Term
		''' <summary>
		''' Inherited defaults to True, which lets the lookup fall back to the entity type's ACL.
		''' Match defaults to All.
		''' </summary>
		Private ReadOnly Inherited As Boolean
		Private ReadOnly Match As MatchMode

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)

			Me.IDTerm = node.GetTerm("id", False)
			Me.AllowTerm = node.GetTerm("allow", False)
			Me.DenyTerm = node.GetTerm("deny", False)

			If Me.IDTerm Is Nothing AndAlso node.HasID() Then
				Me.ID = node.GetID()
			End If

			If Me.AllowTerm Is Nothing AndAlso node.Contains("allow") Then
				Me.Allow = node.GetEnum(Of EntitySecurity.Permissions)("allow", Nothing)
			End If

			If Me.DenyTerm Is Nothing AndAlso node.Contains("deny") Then
				Me.Deny = node.GetEnum(Of EntitySecurity.Permissions)("deny", Nothing)
			End If

			Me.Inherited = node.GetBoolean("inherited", True)
			Me.Match = node.GetEnum(Of MatchMode)("match", MatchMode.All)
		End Sub

		Public Overrides Function GetBoolean(ByVal ctx As Context) As Boolean?
			Dim rctx = DirectCast(ctx, EntityContext)
			Dim entity = rctx.GetEntity(Me.Node, True)

			If entity Is Nothing Then Return Nothing

			Dim ident = rctx.LoadIdentity(Me.Node, Me.ID, Me.IDTerm)
			Dim entry = Me.GetACE(entity, ident)

			If entry Is Nothing Then Return Nothing

			Dim allowed = Me.GetAllowed(ctx)
			Dim denied = Me.GetDenied(ctx)

			' Allow is checked before deny, and a mask that resolves to no value is skipped. With
			' neither mask given, any entry that is found yields True.
			If allowed.HasValue AndAlso Not Me.Matches(entry.Allowed, allowed.Value) Then
				Return False
			ElseIf denied.HasValue AndAlso Not Me.Matches(entry.Denied, denied.Value) Then
				Return False
			Else
				Return True
			End If
		End Function

		Private Function GetACE(ByVal ent As EntityBase, ByVal ident As Identity) As ACE
			If Not Me.Inherited Then
				Return ent.ACL.GetACE(ident)
			Else
				' The entity's own entry wins. The type's ACL is consulted only when the entity's
				' ACL has no entry for this identity.
				Return If(ent.ACL.GetACE(ident),
					ent.Type.ACL.GetACE(ident))
			End If
		End Function

		Private Function GetAllowed(ByVal ctx As Context) As Integer?
			Return Me.Node.GetPermissions(ctx, Me.Allow, Me.AllowTerm, "Allow")
		End Function

		Private Function GetDenied(ByVal ctx As Context) As Integer?
			Return Me.Node.GetPermissions(ctx, Me.Deny, Me.DenyTerm, "Deny")
		End Function

		''' <summary>
		''' Both sides are first cut to GetPermissionsMask. With perms 6 (110) and mask 2 (010), All
		''' and Any give True while Only gives False. With mask 3 (011), All gives False because 6
		''' And 3 is 2, while Any still gives True.
		''' </summary>
		Private Function Matches(ByVal perms As Integer, ByVal maskBits As Integer) As Boolean
			maskBits = maskBits And GetPermissionsMask
			perms = perms And GetPermissionsMask

			Select Case Me.Match
				Case MatchMode.All : Return (perms And maskBits) = maskBits
				Case MatchMode.Any : Return (perms And maskBits) <> 0
				Case MatchMode.Only : Return (perms = maskBits)
				Case Else : Return False
			End Select
		End Function

		Private Enum MatchMode

			All = 0

			Any = 1

			Only = 2

		End Enum

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("has-ace", 0, 3)

				Me.RegisterStringTerm("id")
				Me.RegisterStringTerm("allow")
				Me.RegisterStringTerm("deny")
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New HasACE(node)
			End Function
		End Class

	End Class

End Namespace
