Namespace Canvas

    ''' <summary>
    ''' An item of a canvas collection: found by its ID, created, destroyed and saved with the
    ''' document's design.
    ''' </summary>
    Public Interface ICollectionItem

        Property ID As Guid

        ReadOnly Property IsCreatable As Boolean

        ReadOnly Property IsDestroyable As Boolean

        Sub Destroy()

        Sub ResetDesign()

        Function SaveDesign() As Boolean

    End Interface

End Namespace
