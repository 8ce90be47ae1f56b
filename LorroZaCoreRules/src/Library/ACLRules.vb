' Defines rule-language terms that read user and group data during evaluation. Each term class is
' built only through its nested Factory, which registers the keyword used in rule text and calls
' the private constructor from Create. The constructors decide when the rule is parsed whether the
' target comes from an attribute on the node or from a child term evaluated later. The value terms
' pass both choices to EntityContext.LoadGroup or LoadUser and return one property of the loaded
' entity. The membership terms load the group and user by name themselves and throw RuleException
' when either cannot be found.
Imports System.ComponentModel
Imports System.Text
Imports Sydatra.Data
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core.Security

Namespace Library

    Friend NotInheritable Class GroupNameTerm
        Inherits StringTerm


        ''' <summary>
        ''' The constructor assigns only one of ID and IDTerm, and LoadGroup receives both.
        ''' </summary>
        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' A child term takes priority: when one is present, the node's id is not read at all.
            ' The group is then resolved on each evaluation instead of being fixed when the rule
            ' is parsed.
            If node.SubTerms.Count > 0 Then
                IDTerm = node.SubTerms(0)
            Else
                ID = node.GetID()
            End If
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            ' The DirectCast fails with InvalidCastException unless the evaluation context is an
            ' EntityContext.
            Return DirectCast(ctx, EntityContext).LoadGroup(Node, ID, IDTerm).Name
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory
            ''' <summary>
            ''' Create is the only way to obtain this term because its constructor is private. The
            ''' keyword "group-name" is what the factory registers with its base class.
            ''' </summary>
            Friend Sub New()
                MyBase.New("group-name", 0, 1)

                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New GroupNameTerm(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class IsMemberOf
        Inherits BooleanTerm


        ''' <summary>
        ''' Holds a group name, whichever attribute it came from, because it is only ever passed to
        ''' Group.LoadByName.
        ''' </summary>
        Private ReadOnly ID As String
        Private ReadOnly Member As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            ' When the node has both attributes, "id" wins over "group".
            If node.Contains("id") Then
                ID = node.GetID()
            Else
                ID = node.GetString("group")
            End If

            ' Member stays Nothing when there is no child term, and evaluation then falls back to
            ' the current user.
            If node.SubTerms.Count > 0 Then Member = node.SubTerms(0)
        End Sub

        ''' <summary>
        ''' Both lookups run on every evaluation. The group is checked first, so a missing group is
        ''' reported even when the user is also missing.
        ''' </summary>
        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Dim grp = Group.LoadByName(ID)
            If grp Is Nothing Then Throw New RuleException(Node, "Group '{0}' not found.", ID)

            Dim usr As User

            If Member Is Nothing Then
                usr = User.GetCurrentUser()
            Else
                ' The child term is evaluated as a string and treated as a user name, not as a
                ' numeric id.
                Dim UserName = Member.GetString(ctx)
                usr = User.LoadByName(UserName)
                If usr Is Nothing Then Throw New RuleException(Node, "User '{0}' not found.", UserName)
            End If

            ' The value returned here is never null, even though the return type allows it.
            Return grp.Contains(usr)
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

    Friend NotInheritable Class NotMemberOf
        Inherits BooleanTerm


        Private ReadOnly ID As String
        Private ReadOnly Member As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            If node.Contains("id") Then
                ID = node.GetID()
            Else
                ID = node.GetString("group")
            End If

            If node.SubTerms.Count > 0 Then Member = node.SubTerms(0)
        End Sub

        ''' <summary>
        ''' Mirrors IsMemberOf.GetBooleanValue and differs only in the negated result.
        ''' </summary>
        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Dim grp = Group.LoadByName(ID)
            If grp Is Nothing Then Throw New RuleException(Node, "Group '{0}' not found.", ID)

            Dim usr As User

            If Member Is Nothing Then
                usr = User.GetCurrentUser()
            Else
                Dim UserName = Member.GetString(ctx)
                usr = User.LoadByName(UserName)
                If usr Is Nothing Then Throw New RuleException(Node, "User '{0}' not found.", UserName)
            End If

            ' Only the final result is negated. An unknown group or user still throws rather than
            ' counting as "not a member".
            Return Not grp.Contains(usr)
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

    Friend NotInheritable Class UserFullNameTerm
        Inherits StringTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            If node.SubTerms.Count > 0 Then
                IDTerm = node.SubTerms(0)
            Else
                ' Passes Nothing to GetID, unlike GroupNameTerm, which uses the parameterless
                ' call. LoadUser receives whatever GetID returns.
                ID = node.GetID(Nothing)
            End If
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            ' Returns DisplayName, while UserNameTerm returns Name for the same lookup.
            Return DirectCast(ctx, EntityContext).LoadUser(Node, ID, IDTerm).DisplayName
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("user-full-name", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New UserFullNameTerm(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class UserIDTerm
        Inherits IntegerTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            If node.SubTerms.Count > 0 Then
                IDTerm = node.SubTerms(0)
            Else
                ID = node.GetID(Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Uses the same lookup as the string user terms but returns the loaded user's Id as the
        ''' integer value.
        ''' </summary>
        Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
            Dim usr = DirectCast(ctx, EntityContext).LoadUser(Node, ID, IDTerm)
            Return usr.Id
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("user-id", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New UserIDTerm(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class UserMailTerm
        Inherits StringTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            If node.SubTerms.Count > 0 Then
                IDTerm = node.SubTerms(0)
            Else
                ID = node.GetID(Nothing)
            End If
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            ' Returns the loaded user's Email property.
            Return DirectCast(ctx, EntityContext).LoadUser(Node, ID, IDTerm).Email
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory
            Friend Sub New()
                MyBase.New("user-email", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New UserMailTerm(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class UserNameTerm
        Inherits StringTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            If node.SubTerms.Count > 0 Then
                IDTerm = node.SubTerms(0)
            Else
                ID = node.GetID(Nothing)
            End If
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            ' Returns the user's Name property, the same name that the membership terms pass to
            ' User.LoadByName.
            Return DirectCast(ctx, EntityContext).LoadUser(Node, ID, IDTerm).Name
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory
            Friend Sub New()
                MyBase.New("user-name", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New UserNameTerm(node)
            End Function
        End Class
    End Class

End Namespace
