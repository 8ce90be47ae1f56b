' Edits an existing access control entry for an identity on the first target entity by adding and
' removing single permission flags instead of replacing the masks. Permission lists are
' comma-separated: "X" or "+X" adds a flag, and "-X" removes it. Literal lists are parsed once at
' build time; lists from an allow or deny term are parsed on each run and replace the literal
' masks. Execute takes the entity's own entry or else the entity type's entry, applies the
' additions and then the removals, and writes the result to the entity's ACL.
Imports Sydatra.Rules.Internals
Imports LorroZa.Core
Imports LorroZa.Core.Rules.Internals

Namespace Library
  Friend NotInheritable Class UpdateACE
    Inherits Sydatra.Rules.Internals.ActionBase

    Private ReadOnly ID As String
    Private ReadOnly IDTerm As Sydatra.Rules.Internals.Term
    Private ReadOnly AllowAdd As Integer
    Private ReadOnly AllowRemove As Integer
    Private ReadOnly AllowTerm As Sydatra.Rules.Internals.Term
    Private ReadOnly DenyAdd As Integer
    Private ReadOnly DenyRemove As Integer
    Private ReadOnly DenyTerm As Sydatra.Rules.Internals.Term

    Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
      MyBase.New(node)

      Me.IDTerm = node.GetTerm("id", False)
      Me.AllowTerm = node.GetTerm("allow", False)
      Me.DenyTerm = node.GetTerm("deny", False)

      If (Me.IDTerm Is Nothing AndAlso node.HasID()) Then Me.ID = node.GetID()
      ' Literal masks are parsed only when there is no term and the attribute is present;
      ' otherwise they stay 0, which leaves that side unchanged.
      If (Me.AllowTerm Is Nothing AndAlso node.Contains("allow")) Then
        Dim value As String = node.GetString("allow")
        Dim vals() As String = Me.Split(value)

        Me.AllowAdd = Me.GetAddMask(vals, "Allow")
        Me.AllowRemove = Me.GetRemoveMask(vals, "Allow")
      End If

      If (Me.DenyTerm Is Nothing AndAlso node.Contains("deny")) Then
        Dim value As String = node.GetString("deny")
        Dim vals() As String = Me.Split(value)

        Me.DenyAdd = Me.GetAddMask(vals, "Deny")
        Me.DenyRemove = Me.GetRemoveMask(vals, "Deny")
      End If
    End Sub

    Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Sydatra.Rules.Internals.Control
      Dim etx As EntityContext = CType(ctx, EntityContext)
      Dim ent As EntityBase = etx.GetTargetEntity(0)

      If Not (ent Is Nothing) Then
        Dim identity As Security.Identity = etx.LoadIdentity(Me.Node, Me.ID, Me.IDTerm)
        ' The entity's own entry is preferred and the type's entry is the fallback; either way the
        ' result is written onto the entity. With neither entry, nothing changes.
        Dim ace As Security.ACE = If(ent.ACL.GetACE(identity), ent.Type.ACL.GetACE(identity))

        If Not (ace Is Nothing) Then
          Dim allow As Integer = Me.GetAllowed(ctx, ace.Allowed)
          Dim deny As Integer = Me.GetDenied(ctx, ace.Denied)

          ent.ACL.Add(identity, allow, deny)
        End If
      End If

      Return Sydatra.Rules.Internals.Control.Continue
    End Function

    Private Function GetAllowed(ByVal ctx As Sydatra.Rules.Context, ByVal allowed As Integer) As Integer
      Dim addMask As Integer = Me.AllowAdd
      Dim removeMask As Integer = Me.AllowRemove

      ' GetMasks overwrites both masks only when a term exists; otherwise the build-time masks
      ' apply.
      Me.GetMasks(ctx, Me.AllowTerm, "Allow", addMask, removeMask)

      If (addMask <> 0) Then allowed = (allowed Or addMask)
      ' Removal runs after addition, so a flag listed as both added and removed ends up cleared.
      ' Example: allowed=0101, add=0010, remove=0100 gives 0111, then 0011.
      If (removeMask <> 0) Then allowed = (allowed And Not removeMask)

      Return allowed
    End Function

    Private Function GetDenied(ByVal ctx As Sydatra.Rules.Context, ByVal denied As Integer) As Integer
      Dim addMask As Integer = Me.DenyAdd
      Dim removeMask As Integer = Me.DenyRemove

      Me.GetMasks(ctx, Me.DenyTerm, "Deny", addMask, removeMask)

      If (addMask <> 0) Then denied = (denied Or addMask)
      If (removeMask <> 0) Then denied = (denied And Not removeMask)

      Return denied
    End Function

    Private Sub GetMasks(ByVal ctx As Sydatra.Rules.Context, ByVal csvTerm As Sydatra.Rules.Internals.Term, ByVal name As String, ByRef addMask As Integer, ByRef removeMask As Integer)
      If Not (csvTerm Is Nothing) Then
        Dim value As String = csvTerm.GetString(ctx)

        ' A blank term result is an error, unlike a missing attribute, which leaves that side of
        ' the entry alone.
        If String.IsNullOrWhiteSpace(value) Then
          Throw New Sydatra.Rules.RuleException(Me.Node, "{0} term must have a value.", name)
        End If

        Dim vals() As String = Me.Split(value)

        addMask = Me.GetAddMask(vals, name)
        removeMask = Me.GetRemoveMask(vals, name)
      End If
    End Sub

    Private Function GetAddMask(ByVal vals() As String, ByVal name As String) As Integer
      Dim result As Integer
      ' Entries without a leading "-" count as additions, with any leading "+" stripped: "+A,B,-C"
      ' gives "A,B". An empty result gives 0 without calling ParsePermissions.
      Dim val As String = String.Join(",", vals.Where(Function(v) Not v.StartsWith("-")).Select(Function(v) If(v.StartsWith("+"), v.Substring(1), v)))

      If String.IsNullOrWhiteSpace(val) Then
        result = 0
      Else
        ' Parsed flags are masked with SetPermissionsMask, so bits outside that mask are never
        ' added or removed.
        result = (CInt(Me.Node.ParsePermissions(val, name)) And SetPermissionsMask)
      End If

      Return result
    End Function

    Private Function GetRemoveMask(ByVal vals() As String, ByVal name As String) As Integer
      Dim result As Integer
      ' Only "-" entries count, with the sign stripped: "+A,B,-C" gives "C".
      Dim val As String = String.Join(",", vals.Where(Function(v) v.StartsWith("-")).Select(Function(v) v.Substring(1)))

      If String.IsNullOrWhiteSpace(val) Then
        result = 0
      Else
        result = (CInt(Me.Node.ParsePermissions(val, name)) And SetPermissionsMask)
      End If

      Return result
    End Function

    Private Function Split(ByVal csv As String) As String()
      ' Splitting happens after RemoveWhitespace, and empty entries from doubled or trailing
      ' commas are dropped, so "A,,B," gives two entries.
      Return csv.RemoveWhitespace().Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
    End Function


    Friend NotInheritable Class Factory
      Inherits Sydatra.Rules.Internals.ActionFactory

      Friend Sub New()
        MyBase.New("update-ace", 0, 3, 0, 0)

        MyBase.RegisterStringTerm("id")
        MyBase.RegisterStringTerm("allow")
        MyBase.RegisterStringTerm("deny")
      End Sub

      Public Overrides Function Create(ByVal node As Sydatra.Rules.Internals.TreeNode) As Sydatra.Rules.Internals.Action
        Return New UpdateACE(node)
      End Function

    End Class

  End Class
End Namespace
