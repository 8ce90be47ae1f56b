Namespace Explorer
    ''' <summary>
    ''' Base of the toolbar models; ExplorerToolbar sets IsExplorerToolbar.
    ''' </summary>
    Public Class Toolbar

        Public Property IsExplorerToolbar As Boolean

    End Class

End Namespace
