Namespace Canvas

    ''' <summary>
    ''' The kind of a stored canvas or view state; transient states are the unsaved ones that expire
    ''' (ExpireTransientsTask, setting core.query.transient.age).
    ''' </summary>
    Public Enum CanvasStateType
        Transient = 1
    End Enum

End Namespace
