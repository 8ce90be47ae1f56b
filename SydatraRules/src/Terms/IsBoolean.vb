' Tests whether a string sub-term parses as a Boolean, returning True or False.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class IsBoolean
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
            Dim temp As Boolean

            ' Boolean.TryParse accepts True or False in any case, ignoring surrounding white
            ' space, so " true " gives True and "yes" gives False. A NULL string gives False, not
            ' NULL.
            Return (Boolean.TryParse(value, temp))
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("is-bool", 1, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New IsBoolean(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
