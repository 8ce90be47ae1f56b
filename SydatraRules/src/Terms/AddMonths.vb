Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class AddMonths
        Inherits DateTerm

#Region "Constructors"

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

#End Region

#Region "DateTerm Members"

        ''' <summary>
        ''' See <see cref="Term.GetDate"/> for more information about rule comparisons and <see langword="NULL"/>.
        ''' </summary>
        Public Overrides Function GetDate(ctx As Context) As Date?
            ' retrieve the date
            Dim datOne As Date? = Me.Node.SubTerms(0).GetDate(ctx)
            ' The date is checked first, so a NULL date returns NULL without evaluating the month
            ' count.
            If Not datOne.HasValue Then Return (Nothing)

            ' retrieve the number of months
            Dim intTwo As Integer? = Me.Node.SubTerms(1).GetInteger(ctx)
            ' The day is clamped to the end of the month: 31 January plus 1 month is 28 February,
            ' or 29 in a leap year. Negative counts go back in time, and a result outside the Date
            ' range throws.
            If Not intTwo.HasValue Then Return (Nothing)

            ' add the months to the original date
            Return (datOne.Value.AddMonths(intTwo.Value))
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("add-months", 2, 2)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New AddMonths(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
