''' <summary>
''' How grave an element's error is; an element error carries it as its code.
''' </summary>
Public Enum ValidationType
    [Error] = 0
    Warning = 1
    Information = 2
End Enum
