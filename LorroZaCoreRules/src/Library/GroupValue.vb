' Provides two terms that read from a group loaded through EntityContext.LoadGroup. One returns
' the group's Id. The other iterates the group's members and joins the emails of active members
' who have one into a single string.
Imports Sydatra.Data.Entities
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core.Rules.Library
Imports LorroZa.Core.Security

Namespace Library

    Friend NotInheritable Class GroupIDTerm
        Inherits IntegerTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            ' This term takes only a fixed group id from the node and passes Nothing as the id
            ' term to LoadGroup.
            Me.ID = node.GetID()
        End Sub

        Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
            Dim grp = CType(ctx, EntityContext).LoadGroup(Me.Node, Me.ID, Nothing)
            ' The loaded group is used without a null check.
            Return grp.Id
        End Function

        Private ReadOnly ID As String

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("group-id", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New GroupIDTerm(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class GroupMemberEmail
        Inherits StringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            ' A positional first sub-term, when present, supplies the group id at evaluation time;
            ' otherwise a fixed id is read from the node.
            If node.SubTerms.Count > 0 Then
                Me.IDTerm = node.SubTerms(0)
            Else
                Me.ID = node.GetID()
            End If
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim grp = CType(ctx, EntityContext).LoadGroup(Me.Node, Me.ID, Me.IDTerm)

            Dim emails As New List(Of String)
            ' Enumerating the group yields its members as User objects.
            For Each member As User In grp
                ' Inactive members and members whose email is null or whitespace are skipped.
                If member.IsActive AndAlso Not String.IsNullOrWhiteSpace(member.Email) Then
                    emails.Add(member.Email)
                End If
            Next

            ' Members with emails a@x and b@x give "a@x, b@x"; with no qualifying member
            ' String.Join returns an empty string, not Nothing.
            Return String.Join(", ", emails)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' Registered under "group-email" with "group-member-email" as an additional name.
                MyBase.New("group-email", New String() {"group-member-email"}, 0, 1)
                Me.RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New GroupMemberEmail(node)
            End Function

        End Class

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

    End Class

End Namespace
