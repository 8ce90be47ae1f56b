' A rule term that yields the name of the event held by the current entity context. The value is
' read from the context on every evaluation, and the factory builds one instance per parsed
' event-name node.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals



Namespace Library
Friend NotInheritable Class EventName
    Inherits StringTerm

    '    ========================================================================
    '       Model: event-name
    '
    ' Published: v6.0.16
    ' Last Update: v6.0.59
    ' ========================================================================

#Region "Constructor"

    Private Sub New(node As TreeNode)
        MyBase.New(node)
    End Sub

#End Region

#Region "Term Overrides"

    ''' <summary>
    ''' The cast assumes the term is only evaluated under an EntityContext; under any other context
    ''' type DirectCast throws an InvalidCastException.
    ''' </summary>
    Protected Overrides Function GetStringValue(ctx As Context) As String
        Return DirectCast(ctx, EntityContext).EventName
    End Function

#End Region

#Region "Inner Classes"

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("event-name", 0, 0)
        End Sub

        Public Overrides Function Create(node As TreeNode) As Term
            Return New EventName(node)
        End Function
    End Class

#End Region

End Class
End Namespace
