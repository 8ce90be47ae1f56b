' Tests whether the entity context's current list extension has a given CustomId. The target comes
' from the first sub-term, evaluated on each call, when the node has one; otherwise it is an
' identifier read from the node once, at construction.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals

Namespace Library

    Friend NotInheritable Class IsExtListTerm
        Inherits BooleanTerm

        Private ReadOnly TargetID As String
        Private ReadOnly TargetTerm As Term


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            If node.SubTerms.Count > 0 Then
                TargetTerm = node.SubTerms(0)
            Else
                TargetID = node.GetID()
            End If
        End Sub

        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Dim etx As EntityContext = ctx
            Dim ext = etx.GetListExtension()

            ' A missing extension or a blank CustomId returns False rather than Nothing, so this
            ' term never yields an unknown result.
            If ext Is Nothing Then Return False
            If String.IsNullOrWhiteSpace(ext.CustomId) Then Return False

            Dim listID = Me.TargetID
            If TargetTerm IsNot Nothing Then
                listID = TargetTerm.GetString(ctx)
                ' Only a sub-term result is checked for blankness, and a blank result gives False;
                ' the fixed TargetID is compared as it stands.
                If String.IsNullOrWhiteSpace(listID) Then Return False
            End If

            ' The comparison is ordinal and ignores case, so a CustomId of "Orders" matches a
            ' target of "ORDERS".
            Return String.Equals(ext.CustomId, listID, StringComparison.OrdinalIgnoreCase)
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("is-ext-list", 0, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New IsExtListTerm(node)
            End Function
        End Class
    End Class

End Namespace
