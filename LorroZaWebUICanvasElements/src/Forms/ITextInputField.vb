' Contract requiring implementers to expose a Placeholder string that can be read and written.
Namespace Forms
Public Interface ITextInputField
    Property Placeholder As String
End Interface
End Namespace
