Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class AddDays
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
            ' The date is checked first, so a NULL date returns NULL without evaluating the day
            ' count.
            If Not datOne.HasValue Then Return (Nothing)

            ' retrieve the number of days
            Dim intTwo As Integer? = Me.Node.SubTerms(1).GetInteger(ctx)
            ' The time of day is kept and boundaries roll over: 30 December plus 3 days is 2
            ' January. Negative counts go back in time, and out-of-range results throw.
            If Not intTwo.HasValue Then Return (Nothing)

            ' add the days to the original date
            Return (datOne.Value.AddDays(intTwo.Value))
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("add-days", 2, 2)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New AddDays(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
