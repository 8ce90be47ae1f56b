Namespace Forms
    ''' <summary>
    ''' The codes of a form field's design errors: the core element reports a missing required
    ''' value with code 0.
    ''' </summary>
    Public Enum ValidationError
        Required = 0
    End Enum
End Namespace
