Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Security


Namespace Library
''' <summary>
''' Adds each user named by a term to the group whose name is the node ID.
''' </summary>
Public Class GroupMemberAdd
    Inherits ActionBase

    '    ========================================================================
    '       Model: group-member-add ({id} | {term})
    '
    '    Purpose: Adds a member to a specified group.
    '
    '  Arguments: 
    '      id - An optional string containing the ID of a group.
    '    terms - Optional string terms containing user names.
    '
    ' Published: v6.2.243
    ' Last Update: v6.2.243
    ' ========================================================================

#Region "Private Members"

    Private ReadOnly ID As String

#End Region

#Region "Constructor"

    Private Sub New(node As TreeNode)
        MyBase.New(node)

        ID = node.GetID
    End Sub

#End Region

#Region "Action Overrides"

    Protected Overrides Function Execute(ctx As Context) As Control
        ' The ID is looked up as a group name. A missing group fails the action before any term is
        ' evaluated.
        Dim grp As Group = Group.LoadByName(ID)

        If grp Is Nothing Then Throw New RuleException(Node, "Group not found: {0}", ID)

        For Each term As Term In Node.SubTerms
            Dim name As String = term.GetString(ctx)

            ' Blank user names are skipped rather than treated as errors.
            If String.IsNullOrWhiteSpace(name) Then Continue For

            Dim usr As User = User.LoadByName(name)

            ' An unknown user throws at that term's node. Users from earlier terms have already
            ' been passed to Members.Add.
            If usr Is Nothing Then Throw New RuleException(term.Node, "User not found: {0}", name)

            grp.Members.Add(usr)
        Next

        Return Control.Continue
    End Function

#End Region

#Region "Inner Classes"

    Friend NotInheritable Class Factory
        Inherits ActionFactory

        Friend Sub New()
            ' Requires at least one term, with no practical upper limit.
            MyBase.New("group-member-add", 1, System.Int32.MaxValue)
        End Sub

        Public Overrides Function Create(node As TreeNode) As Action
            Return New GroupMemberAdd(node)
        End Function
    End Class

#End Region

End Class
End Namespace
