' Yields the message of the exception that the context reports as active; the term takes no
' sub-terms.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class ExceptionTerm
        Inherits StringTerm

#Region "Constructors"

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

#End Region

#Region "Term Members"

        Public Overrides Function GetString(ctx As Context) As String
            ' When GetActive gives Nothing, the term evaluates to NULL rather than an empty
            ' string, so rules can test it like any other NULL value.
            Dim ex As Exception = ctx.Exceptions.GetActive()
            If ex IsNot Nothing Then
                Return ex.Message
            End If
            Return (Nothing)
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("exception", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New ExceptionTerm(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
