Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class AddHours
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
            ' The date is checked first, so a NULL date returns NULL without evaluating the hour
            ' count.
            If Not datOne.HasValue Then Return (Nothing)

            ' retrieve the number of hours
            Dim intTwo As Integer? = Me.Node.SubTerms(1).GetInteger(ctx)
            ' The day rolls over when needed: 22:00 plus 5 hours is 03:00 on the next day. No
            ' time-zone adjustment is made, and out-of-range results throw.
            If Not intTwo.HasValue Then Return (Nothing)

            ' add the hours to the original date
            Return (datOne.Value.AddHours(intTwo.Value))
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("add-hours", 2, 2)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New AddHours(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
