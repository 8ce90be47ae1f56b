' Rule terms that resolve a group and report its ID, its name or its members' emails, plus a pair
' of membership tests. The ID, name and email terms cast the context to EntityContext and ask it
' to load the group for this node, from the node's ID or from an evaluated sub-term. The
' membership tests instead look the group up with Group.LoadByName. They take the user from a
' sub-term, or the current user when there is none. The two membership classes share their
' construction and lookup and differ only in negating the final Contains result, so a change to
' one usually belongs in both.
Imports System
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports System.Collections.Generic
Imports LorroZa.Core.Security


Namespace Terms

    '''-------------------------------------------------------------------------------------------------
    ''' <summary>The group's ID.</summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class GroupIDTerm
        Inherits IntegerTerm


        '''-------------------------------------------------------------------------------------------------
        ''' <summary>The group ID.</summary>
        ''' <remarks>The ID is workflow-specific, set in node.  To get a true column ID, the name must be
        '''          hashed with the group's ID.</remarks>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly ID As String


        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' The ID is read once when the rule is built; this term has no sub-term form and
            ' always works from this fixed value.
            ID = node.GetID()
        End Sub


        Public Overrides Function GetInteger(Ctx As Context) As Integer?
            ' DirectCast throws InvalidCastException when the rule runs under a context that is
            ' not an EntityContext; there is no Nothing fallback here, unlike the decision terms.
            Dim dc As EntityContext = DirectCast(Ctx, EntityContext)
            ' Passing Nothing as the term argument means the group is resolved only from the ID
            ' captured in the constructor.
            Dim grp As Group = dc.LoadGroup(Node, ID, Nothing)
            Return grp.Id
        End Function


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

    '''-------------------------------------------------------------------------------------------------
    ''' <summary>Group's email(s) as a comma-seperated list. </summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class GroupMailTerm
        Inherits StringTerm


        '''-------------------------------------------------------------------------------------------------
        ''' <summary>The group ID.</summary>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly ID As String

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>The group ID term.</summary>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly IDTerm As Term


        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' Exactly one of IDTerm and ID ends up set: a sub-term takes priority and the node ID
            ' is then never read.
            If node.SubTerms.Count > 0 Then
                IDTerm = node.SubTerms(0)
            Else
                ID = node.GetID()
            End If
        End Sub


        Public Overrides Function GetString(Ctx As Context) As String
            Dim dc As EntityContext = DirectCast(Ctx, EntityContext)
            ' Both fields are passed along; per the constructor at most one of them is
            ' non-Nothing.
            Dim grp As Group = dc.LoadGroup(Node, ID, IDTerm)

            Dim mailList As New List(Of String)
            ' Iterating the group yields its users; inactive users and users whose email is empty
            ' or whitespace are left out.
            For Each u As User In grp
                If u.IsActive AndAlso Not String.IsNullOrWhiteSpace(u.Email) Then
                    mailList.Add(u.Email)
                End If
            Next
            ' Joined with a bare comma and no spaces. For example, three members where one is
            ' inactive and one has a blank email give a single entry. A group with no qualifying
            ' members gives an empty string, not Nothing.
            Return String.Join(",", mailList)
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("group-email", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New GroupMailTerm(node)
            End Function
        End Class
    End Class

    '''-------------------------------------------------------------------------------------------------
    ''' <summary>The group's name.</summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class GroupNameTerm
        Inherits StringTerm


        '''-------------------------------------------------------------------------------------------------
        ''' <summary>The group ID.</summary>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly ID As String

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>The group ID term.</summary>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly IDTerm As Term


        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' Same sub-term-or-ID choice as the email term: a sub-term wins and the node ID is
            ' then left unset.
            If node.SubTerms.Count > 0 Then
                IDTerm = node.SubTerms(0)
            Else
                ID = node.GetID()
            End If
        End Sub


        Public Overrides Function GetString(Ctx As Context) As String
            Dim dc As EntityContext = DirectCast(Ctx, EntityContext)
            ' A group loaded by fixed ID or by an evaluated sub-term yields the same name; only
            ' the source of the identifier differs.
            Dim grp As Group = dc.LoadGroup(Node, ID, IDTerm)
            Return grp.Name
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("group-name", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New GroupNameTerm(node)
            End Function
        End Class
    End Class


    '''-------------------------------------------------------------------------------------------------
    ''' <summary>Checks if the named user is part of a group.</summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class IsMemberOf
        Inherits BooleanTerm


        '''-------------------------------------------------------------------------------------------------
        ''' <summary>The group ID.</summary>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly ID As String

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>The member term being checked.</summary>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly Member As Term


        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' An id attribute takes precedence over a group attribute. Either value is later
            ' passed to Group.LoadByName, so it is used as a group name.
            If node.Contains("id") Then
                ID = node.GetID()
            Else
                ID = node.GetString("group")
            End If
            ' Without a sub-term Member stays Nothing, and evaluation falls back to the current
            ' user.
            If node.SubTerms.Count > 0 Then
                Member = node.SubTerms(0)
            End If
        End Sub


        Public Overrides Function GetBoolean(ctx As Context) As Boolean?
            ' The group is looked up again on every evaluation rather than held on the term.
            Dim grp As Group = Group.LoadByName(ID)
            ' A missing group raises an error instead of returning False, so a misspelled group
            ' name stops the rule rather than quietly failing the test.
            If grp Is Nothing Then Throw New RuleException(Node, "Group '{0}' not found.", ID)

            Dim u As User
            If Member Is Nothing Then
                ' Only the named-user path below checks for a user that cannot be found; this path
                ' passes the current user straight to Contains.
                u = User.GetCurrentUser()
            Else
                ' The member sub-term is evaluated to a string and resolved by user name; an
                ' unknown name raises RuleException with that name.
                Dim n = Member.GetString(ctx)
                u = User.LoadByName(n)
                If u Is Nothing Then Throw New RuleException(Node, "User '{0}' not found.", n)
            End If
            Return grp.Contains(u)
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("is-member-of", 0, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New IsMemberOf(node)
            End Function
        End Class
    End Class


    '''-------------------------------------------------------------------------------------------------
    ''' <summary>Checks if the named user is NOT part of a group.</summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class NotMemberOf
        Inherits BooleanTerm


        '''-------------------------------------------------------------------------------------------------
        ''' <summary>The group ID.</summary>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly ID As String

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>The member term being checked.</summary>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly Member As Term


        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' Same attribute precedence as IsMemberOf: id first, then group.
            If node.Contains("id") Then
                ID = node.GetID()
            Else
                ID = node.GetString("group")
            End If
            If node.SubTerms.Count > 0 Then
                Member = node.SubTerms(0)
            End If
        End Sub


        Public Overrides Function GetBoolean(ctx As Context) As Boolean?
            Dim grp As Group = Group.LoadByName(ID)
            ' Throwing here means an unknown group never counts as "not a member"; the rule fails
            ' instead of the test passing.
            If grp Is Nothing Then Throw New RuleException(Node, "Group '{0}' not found.", ID)

            Dim u As User
            If Member Is Nothing Then
                u = User.GetCurrentUser()
            Else
                Dim n = Member.GetString(ctx)
                u = User.LoadByName(n)
                If u Is Nothing Then Throw New RuleException(Node, "User '{0}' not found.", n)
            End If
            ' This negation is the only difference from IsMemberOf; group lookup, user selection
            ' and both errors are the same.
            Return Not grp.Contains(u)
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("not-member-of", 0, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New NotMemberOf(node)
            End Function
        End Class
    End Class

End Namespace
