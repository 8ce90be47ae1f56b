' Returns the weekday of a date sub-term as an integer, or NULL when the date is NULL.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class DayOfWeek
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

            ' CInt on the System.DayOfWeek enum numbers the week from Sunday as 0 to Saturday as
            ' 6, so a Monday yields 1.
            Return (CInt(dat.Value.DayOfWeek))
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' Registered under two keywords, both building this term with exactly one
                ' sub-term.
                MyBase.New(New String() {"weekday", "day-of-week"}, 1, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New DayOfWeek(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
