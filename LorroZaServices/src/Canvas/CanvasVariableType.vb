' Four variable kinds are numbered from one, so a default value of zero names none of them.
Namespace Canvas
    Public Enum CanvasVariableType
        [Boolean] = 1
        [Date] = 2
        [Number] = 3
        [String] = 4
    End Enum
End Namespace
