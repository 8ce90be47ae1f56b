' Returns the day-of-month number of a date sub-term, from 1 to 31, or NULL when the date is NULL.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class DayOfMonth
        Inherits IntegerTerm

#Region "Constructors"

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

#End Region

#Region "IntegerTerm Members"

        ''' <summary>
        ''' See <see cref="Term.GetInteger"/> for more information about rule comparisons and <see langword="NULL"/>.
        ''' </summary>
        Public Overrides Function GetInteger(ctx As Context) As Integer?
            Dim dat As Date? = Me.Node.SubTerms(0).GetDate(ctx)
            If Not dat.HasValue Then Return (Nothing)

            ' Day depends only on the calendar date, so the time of day has no effect; the 31st of
            ' any month yields 31.
            Return (dat.Value.Day)
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' Both keywords create the same term, with the single sub-term bound 1 to 1.
                MyBase.New(New String() {"day", "day-of-month"}, 1, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New DayOfMonth(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
