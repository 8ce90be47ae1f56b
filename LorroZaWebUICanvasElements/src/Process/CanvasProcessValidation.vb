Namespace Process
    ''' <summary>
    ''' The codes of a process element's design errors: the core element reports that all its
    ''' sections are hidden with code 0.
    ''' </summary>
    Public Enum CanvasProcessValidation
        ProcessViewerMustContainElements = 0
    End Enum
End Namespace
