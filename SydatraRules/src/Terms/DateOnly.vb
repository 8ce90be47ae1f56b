' Truncates a date sub-term to midnight of the same day, dropping the time of day; a NULL date
' yields NULL.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class DateOnly
        Inherits DateTerm

#Region "Constructors"

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

#End Region

#Region "DateTerm Members"

        Public Overrides Function GetDate(ctx As Context) As Date?
            Dim value As Date? = Me.Node.SubTerms(0).GetDate(ctx)
            If Not value.HasValue Then Return (Nothing)

            ' Date keeps the year, month and day and zeroes the time, so 14:30 on a given day
            ' becomes 00:00 on that day.
            Return (value.Value.Date)
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' Takes exactly one sub-term, the date read at index 0.
                MyBase.New("date-only", 1, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New DateOnly(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
