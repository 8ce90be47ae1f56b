Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class AddYears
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
            ' The date is checked first, so a NULL date returns NULL without evaluating the year
            ' count.
            If Not datOne.HasValue Then Return (Nothing)

            ' retrieve the number of years
            Dim intTwo As Integer? = Me.Node.SubTerms(1).GetInteger(ctx)
            ' 29 February plus 1 year gives 28 February, because the day is clamped. Negative
            ' counts go back in time, and a result outside the Date range throws.
            If Not intTwo.HasValue Then Return (Nothing)

            ' add the years to the original date
            Return (datOne.Value.AddYears(intTwo.Value))
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("add-years", 2, 2)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New AddYears(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
