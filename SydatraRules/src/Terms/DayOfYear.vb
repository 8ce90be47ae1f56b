' Returns the ordinal day within the year of a date sub-term, or NULL when the date is NULL.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class DayOfYear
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

            ' Counts from 1 on the first of January up to 365, or up to 366 on the last day of a
            ' leap year; the first of February yields 32.
            Return (dat.Value.DayOfYear)
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' Exactly one sub-term: the date read at index 0.
                MyBase.New("day-of-year", 1, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New DayOfYear(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
