Namespace Global

    ''' <summary>
    ''' The canvas features' resources (labels and descriptions of their editors, keyed
    ''' Prefix_Label_Property), read by the features' ResourceAssignment from CanvasRx.resx.
    ''' </summary>
    Public NotInheritable Class CanvasRx
        Private Sub New()
        End Sub
    End Class

End Namespace
