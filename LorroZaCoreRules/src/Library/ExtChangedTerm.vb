' Reports whether there are pending changes, at a scope chosen by an identifier string. A blank
' identifier checks the whole data layer. An identifier without a colon checks one extension, and
' one with a colon checks one extension column. The identifier is either read from the node once,
' at construction, or produced by an "id" sub-term on each evaluation, and GetID chooses between
' the two.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals

Namespace Library

    Friend NotInheritable Class ExtChangedTerm
        Inherits BooleanTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then
                ID = node.GetID(Nothing)
            End If
        End Sub

        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Dim etx As EntityContext = ctx
            Dim extID = GetID(ctx)

            ' Both Nothing and whitespace count as blank, so an "id" sub-term that evaluates to
            ' empty also falls back to the whole-data-layer check.
            If String.IsNullOrWhiteSpace(extID) Then
                Return etx.DAL.HasChanges()
            End If

            ' Only the presence of a colon decides the branch: "abc" is loaded as an extension,
            ' while "abc:def" is loaded as an extension column.
            If extID.IndexOf(":"c) < 0 Then
                Dim ext = etx.LoadExtension(Node, extID, True)
                Return etx.DAL.HasChanges(ext)
            End If

            Dim col = etx.LoadExtensionColumn(Node, extID, Nothing)
            Return etx.DAL.HasChanged(col)
        End Function

        Protected Function GetID(ctx As Context) As String
            ' ID is assigned only when the node has no "id" sub-term, so each instance uses
            ' exactly one of the two sources.
            If IDTerm Is Nothing Then Return ID
            Return IDTerm.GetString(ctx)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-changed", 0, 1)

                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New ExtChangedTerm(node)
            End Function
        End Class
    End Class

End Namespace
