' Boolean term that tests the ACE an identity holds in the ACL of the context's first target
' entity against optional allow and deny permission masks. The identity, allow and deny values
' each come from a sub-term when one is present, otherwise from a node attribute. The constructor
' fixes which source is used, and evaluation resolves the values, finds the ACE and compares each
' mask under the match mode. A missing entity or ACE gives no value, and an ACE that fails either
' given mask gives False.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core.Security

Namespace Library
	Friend NotInheritable Class HasACE
		Inherits BooleanTerm

#Region " Object Model "

		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term

		Private ReadOnly Allow As Integer?
		Private ReadOnly AllowTerm As Term

		Private ReadOnly Deny As Integer?
		Private ReadOnly DenyTerm As Term

		Private ReadOnly Inherited As Boolean

		Private ReadOnly Match As MatchMode

		''' <summary>
		''' All needs every masked flag set, Any needs at least one, and Only needs the masked flags
		''' to be exactly equal.
		''' </summary>
		Private Enum MatchMode
			All
			Any
			Only
		End Enum

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			IDTerm = node.GetTerm("id", False)
			AllowTerm = node.GetTerm("allow", False)
			DenyTerm = node.GetTerm("deny", False)

			If IDTerm Is Nothing AndAlso node.HasID() Then
				ID = node.GetID()
			End If

			If AllowTerm Is Nothing AndAlso node.Contains("allow") Then
				Allow = node.GetEnum(Of EntitySecurity.Permissions)("allow", Nothing)
			End If

			If DenyTerm Is Nothing AndAlso node.Contains("deny") Then
				Deny = node.GetEnum(Of EntitySecurity.Permissions)("deny", Nothing)
			End If

			' Falling back to the entity type's ACL is on unless the node turns it off.
			Inherited = node.GetBoolean("inherited", True)

			Match = node.GetEnum(Of MatchMode)("match", MatchMode.All)
		End Sub

#End Region

		Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
			Dim entity = DirectCast(ctx, EntityContext).GetTargetEntity(0)
			If entity Is Nothing Then
				Return Nothing
			End If

			Dim identity = DirectCast(ctx, EntityContext).LoadIdentity(Node, ID, IDTerm)

			Dim ce = GetACE(entity, identity)
			If ce Is Nothing Then
				Return Nothing
			End If

			Dim allowed = GetAllowed(ctx)
			Dim denied = GetDenied(ctx)

			' A mask with no value is not checked, so with neither mask given the result is True
			' whenever an ACE exists.
			If allowed.HasValue AndAlso Not Matches(ce.Allowed, allowed.Value) Then
				Return False
			End If

			If denied.HasValue AndAlso Not Matches(ce.Denied, denied.Value) Then
				Return False
			End If

			Return True
		End Function

		Private Function GetACE(ent As EntityBase, identity As Identity) As ACE
			If Not Inherited Then
				Return ent.ACL.GetACE(identity)
			End If

			'Try to get explicit entity ACE
			Dim ace As ACE = ent.ACL.GetACE(identity)
			' An explicit entity ACE wins outright, and the type's ACE is not consulted even if it
			' grants more.
			If ace IsNot Nothing Then
				Return ace
			End If

			'No entity ACE, try entity type ACE
			Return ent.Type.ACL.GetACE(identity)
		End Function

		Private Function GetAllowed(ctx As Context) As Integer?
			Return Node.GetPermissions(ctx, Allow, AllowTerm, "Allow")
		End Function

		Private Function GetDenied(ctx As Context) As Integer?
			Return Node.GetPermissions(ctx, Deny, DenyTerm, "Deny")
		End Function

		''' <summary>
		''' Both sides are cut to the standard flags first, so other bits never affect any mode.
		''' </summary>
		Private Function Matches(perms As Integer, mask As Integer) As Boolean
			'Only use normal (standard) permission flags
			mask = mask And GetPermissionsMask
			perms = perms And GetPermissionsMask

			' Example after masking, perms 6 and mask 3: All gives 6 And 3 = 2, which is not 3, so
			' False. Any gives 2 <> 0, so True. Only gives 6 <> 3, so False.
			Select Case Match
				Case MatchMode.All
					Return (perms And mask) = mask
				Case MatchMode.Any
					Return (perms And mask) <> 0
				Case MatchMode.Only
					Return perms = mask
				Case Else
					Return False
			End Select
		End Function

#Region " Factory "

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("has-ace", 0, 3)

				RegisterStringTerm("id")
				RegisterStringTerm("allow")
				RegisterStringTerm("deny")
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New HasACE(node)
			End Function
		End Class

#End Region

	End Class
End Namespace
