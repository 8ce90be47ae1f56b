' Tests whether a string sub-term parses as a date, returning True or False.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class IsDate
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
            Dim temp As Date

            ' Date.TryParse follows the current culture's formats, so the same text can pass under
            ' one culture and fail under another. A NULL string gives False, and the parsed value
            ' in temp is discarded.
            Return (Date.TryParse(value, temp))
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("is-date", 1, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New IsDate(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
