' Returns the title of a security user, whom the context finds either from a sub-term evaluated on
' each read or from a fixed id taken from the node when the term is built.
Imports Sydatra.Data
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class UserTitleTerm
        Inherits StringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            ' Only one source is kept: a sub-term leaves ID as Nothing, and without a sub-term
            ' IDTerm stays Nothing.
            If node.SubTerms.Count > 0 Then
                IDTerm = node.SubTerms(0)
            Else
                ID = node.GetID(Nothing)
            End If
        End Sub


        Public Overrides Function GetString(ctx As Sydatra.Rules.Context) As String
            Dim user As ISecurityUser = (DirectCast(ctx, EntityContext)).LoadUser(Node, ID, IDTerm)

            Return user.Title
        End Function

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New(
                "user-title",
                minSubTerms:=0, maxSubTerms:=1
            )

                MyBase.RegisterStringTerm("id")
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New UserTitleTerm(node)
            End Function
        End Class
    End Class
End Namespace
