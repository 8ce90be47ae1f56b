' Takes the hour, 0 to 23, from the date given by the first sub-term. An empty date passes through
' as Nothing.
Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' The hour from a date.
''' </summary>
Friend NotInheritable Class Hour : Inherits IntegerTerm

    Private Sub New(node As TreeNode)
        MyBase.New(node)
    End Sub

    Public Overrides Function GetInteger(ctx As Context) As Integer?
        Dim dt = Node.SubTerms(0).GetDate(ctx)
        If Not dt.HasValue Then Return Nothing
        ' The hour is read as stored, with no conversion between local time and UTC; 23:30 gives
        ' 23.
        Return dt.Value.Hour
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory
        Friend Sub New()
            MyBase.New("hour", 1, 1)
        End Sub
        Public Overrides Function Create(node As TreeNode) As Term
            Return New Hour(node)
        End Function
    End Class

End Class
End Namespace
