' Tests whether a string sub-term parses as an integer, returning the parse outcome as a Boolean.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class IsInteger
        Inherits BooleanTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

#Region "Term Members"

        ''' <summary>
        ''' See <see cref="Term.GetBoolean"/> for more information about rule comparisons and <see langword="NULL"/>.
        ''' </summary>
        Public Overrides Function GetBoolean(ctx As Context) As Boolean?
            Dim value As String = Me.Node.SubTerms(0).GetString(ctx)
            Dim temp As Integer

            ' TryParse is called on the string value itself, and temp receives the parsed number.
            ' That number is discarded; only the success flag is returned.
            Return (value.TryParse(temp))
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("is-int", 1, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New IsInteger(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
