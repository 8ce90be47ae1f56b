Imports System
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Security


Namespace Terms

    '''-------------------------------------------------------------------------------------------------
    ''' <summary>Get the user full name from the ID or from the current user.</summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class UserFullNameTerm
        Inherits StringTerm


        '''-------------------------------------------------------------------------------------------------
        ''' <summary>The user ID.</summary>
        ''' <remarks>The ID is set in the rule config and is either a number or literal username or
        '''          email. If not specified, default to the current user.</remarks>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly ID As String


        '''-------------------------------------------------------------------------------------------------
        ''' <summary>The user ID term. </summary>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly IDTerm As Term


        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' A sub-term, when present, takes precedence over a literal ID on the node.
            If node.SubTerms.Count > 0 Then
                IDTerm = node.SubTerms(0)
            Else
                ' With neither a sub-term nor a node ID, both ID and IDTerm stay Nothing, and
                ' LoadUser is left to choose the user.
                ID = node.GetID(Nothing)
            End If
        End Sub

        Public Overrides Function GetString(ctx As Context) As String
            Dim dc = DirectCast(ctx, EntityContext)
            Dim usr = dc.LoadUser(Node, ID, IDTerm)
            ' This returns DisplayName, not the login Name returned by UserRefNameTerm.
            Return usr.DisplayName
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

End Namespace
