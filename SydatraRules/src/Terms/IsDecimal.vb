' Tests whether a string sub-term parses as a decimal number, returning True or False.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class IsDecimal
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
            Dim temp As Decimal

            ' Decimal.TryParse uses the current culture's decimal and group separators, so "1,5"
            ' is accepted or rejected depending on the culture. A NULL string gives False, and the
            ' parsed value is discarded.
            Return (Decimal.TryParse(value, temp))
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("is-decimal", 1, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New IsDecimal(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
