' Changes the allow and deny permission bits an identity has on the current entity. The
' constructor turns fixed "allow" and "deny" lists into add and remove bit masks at parse time;
' when these are given as terms, GetMasks parses them on each run instead. Execute finds the
' identity's ACE on the entity, falling back to the entity type's ACL. It then applies the masks
' to that ACE's bits in GetAllowed and GetDenied and writes the result to the entity's own ACL.
Imports Sydatra
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Security

Namespace Actions
    ''' <summary>
    ''' Updates an ACE attached to an entity.
    ''' </summary>
    ''' <remarks>
    ''' All permission combinations are allowed.
    ''' </remarks>
    Friend NotInheritable Class UpdateACE
        Inherits ActionBase

#Region " Terms "

        Friend NotInheritable Class Factory
            Inherits ActionFactory
            Friend Sub New()
                MyBase.New("update-ace", 0, 3, 0, 0)
                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("allow")
                Me.RegisterStringTerm("deny")
            End Sub
            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New UpdateACE(node)
            End Function
        End Class

#End Region

#Region " Public Methods "

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly AllowAdd As Integer
        Private ReadOnly AllowRemove As Integer
        Private ReadOnly AllowTerm As Term
        Private ReadOnly DenyAdd As Integer
        Private ReadOnly DenyRemove As Integer
        Private ReadOnly DenyTerm As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.IDTerm = node.GetTerm("id", False)
            Me.AllowTerm = node.GetTerm("allow", False)
            Me.DenyTerm = node.GetTerm("deny", False)
            ' The identity id is fixed only when the node has one; otherwise ID stays Nothing and
            ' LoadIdentity receives that pair.
            If Me.IDTerm Is Nothing AndAlso node.HasID() Then Me.ID = node.GetID()
            If Me.AllowTerm Is Nothing AndAlso node.Contains("allow") Then
                ' List format: comma separated, with whitespace ignored. Entries starting with "-"
                ' remove bits; entries with "+" or no prefix add them. Example: "A, +B, -C" builds
                ' the add mask from "A,B" and the remove mask from "C".
                Dim vals As String() = Split(node.GetString("allow"))
                Me.AllowAdd = GetAddMask(vals, "Allow")
                Me.AllowRemove = GetRemoveMask(vals, "Allow")
            End If
            If Me.DenyTerm Is Nothing AndAlso node.Contains("deny") Then
                Dim vals As String() = Split(node.GetString("deny"))
                Me.DenyAdd = GetAddMask(vals, "Deny")
                Me.DenyRemove = GetRemoveMask(vals, "Deny")
            End If
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Control
            Dim etx As EntityContext = CType(ctx, EntityContext)
            Dim ent As EntityBase = etx.GetEntity(Me.Node, True)
            If ent IsNot Nothing Then
                Dim ident As Identity = etx.LoadIdentity(Me.Node, Me.ID, Me.IDTerm)
                ' If neither the entity nor its type holds an ACE for the identity, nothing
                ' changes. An ACE found only on the type is written, with the changes, into the
                ' entity's own ACL by Add.
                Dim aces As ACE = If(ent.ACL.GetACE(ident), ent.Type.ACL.GetACE(ident))
                If aces IsNot Nothing Then
                    Dim allowed As Integer = Me.GetAllowed(ctx, aces.Allowed)
                    Dim denied As Integer = Me.GetDenied(ctx, aces.Denied)
                    ent.ACL.Add(ident, allowed, denied)
                End If
            End If
            Return Control.Ok
        End Function

        Private Function GetAllowed(ByVal ctx As Sydatra.Rules.Context, ByVal allowed As Integer) As Integer
            Dim add As Integer = Me.AllowAdd
            Dim [rem] As Integer = Me.AllowRemove
            Me.GetMasks(ctx, Me.AllowTerm, "Allow", add, [rem])
            ' Add is applied before remove, so a bit present in both masks ends up cleared.
            ' Example: allowed 0101, add 0010 and remove 0100 give 0111, then 0011.
            If add <> 0 Then allowed = (allowed Or add)
            If [rem] <> 0 Then allowed = (allowed And Not [rem])
            Return allowed
        End Function

        Private Function GetDenied(ByVal ctx As Sydatra.Rules.Context, ByVal denied As Integer) As Integer
            Dim add As Integer = Me.DenyAdd
            Dim [rem] As Integer = Me.DenyRemove
            Me.GetMasks(ctx, Me.DenyTerm, "Deny", add, [rem])
            If add <> 0 Then denied = (denied Or add)
            If [rem] <> 0 Then denied = (denied And Not [rem])
            Return denied
        End Function

#End Region

#Region " Private Methods "

        Private Sub GetMasks(ByVal ctx As Sydatra.Rules.Context, ByVal csvTerm As Term, ByVal name As String, ByRef addMask As Integer, ByRef removeMask As Integer)
            ' A term overrides the parse-time masks and is evaluated on each run; an empty result
            ' is a rule error. When there is no term, the masks passed in are left unchanged.
            If csvTerm IsNot Nothing Then
                Dim csv As String = csvTerm.GetString(ctx)
                If String.IsNullOrWhiteSpace(csv) Then Throw New Sydatra.Rules.RuleException(Me.Node, "{0} term must have a value.", name)
                Dim vals As String() = Split(csv)
                addMask = GetAddMask(vals, name)
                removeMask = GetRemoveMask(vals, name)
            End If
        End Sub

        Private Function GetAddMask(ByVal vals As String(), ByVal name As String) As Integer
            ' Entries starting with "-" are skipped and a leading "+" is stripped. If the join is
            ' blank, 0 is returned without calling ParsePermissions.
            Dim csv As String = String.Join(",", From val As String In vals Where Not val.StartsWith("-") Select If(val.StartsWith("+"), val.Substring(1), val))
            If String.IsNullOrWhiteSpace(csv) Then Return 0
            ' Parsed bits are masked with SetPermissionsMask, so bits outside that mask are never
            ' added or removed.
            Return (Node.ParsePermissions(csv, name) And SetPermissionsMask)
        End Function

        Private Function GetRemoveMask(ByVal vals As String(), ByVal name As String) As Integer
            ' Only entries starting with "-" are kept, without the sign; a list holding only bare
            ' "-" entries joins to blank and returns 0.
            Dim csv As String = String.Join(",", From val As String In vals Where val.StartsWith("-") Select val.Substring(1))
            If String.IsNullOrWhiteSpace(csv) Then Return 0
            Return (Node.ParsePermissions(csv, name) And SetPermissionsMask)
        End Function

        Private Function Split(ByVal csv As String) As String()
            ' Whitespace is removed before splitting and empty entries are dropped, so " A , -B
            ' ,," yields {"A", "-B"}.
            Return csv.RemoveWhitespace().Split({","c}, StringSplitOptions.RemoveEmptyEntries)
        End Function

#End Region

    End Class

End Namespace
