' Syntax tree node for an action element that, on top of the base node's attributes, holds the
' child terms and actions parsed beneath it. Each lookup is forwarded to the matching collection
' with this node passed along, together with the keyword and either the required flag or a min/max
' count.
Imports System.Xml.Linq

Namespace Internals

    Public NotInheritable Class ActionNode
        Inherits SyntaxTreeNode

        Public ReadOnly Property SubTerms As TermCollection
        Public ReadOnly Property SubActions As ActionCollection

        Friend Sub New(source As String, node As XElement, terms As TermCollection, actions As ActionCollection)
            MyBase.New(source, node)
            Me.SubTerms = terms
            Me.SubActions = actions
        End Sub

        ''' <summary>
        ''' With the default required=True, the collection decides what happens when no child action
        ''' has the keyword. Pass False for an optional child.
        ''' </summary>
        Public Function GetAction(keyword As String, Optional required As Boolean = True) As Action
            Return SubActions.GetAction(Me, keyword, required)
        End Function

        Public Function GetActions(keyword As String, Optional min As Integer = 0, Optional max As Integer = Integer.MaxValue) As List(Of Action)
            Return SubActions.GetActions(Me, keyword, min, max)
        End Function

        Public Function GetTerm(keyword As String, Optional required As Boolean = True) As Term
            Return SubTerms.GetTerm(Me, keyword, required)
        End Function

        Public Function GetTerms(keyword As String, Optional min As Integer = 0, Optional max As Integer = Integer.MaxValue) As List(Of Term)
            Return SubTerms.GetTerms(Me, keyword, min, max)
        End Function

    End Class

End Namespace
