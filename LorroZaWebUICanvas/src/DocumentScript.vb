' Holds a script's identity, view state key and context variables.
Imports LorroZa.Services.Canvas

Public Class DocumentScript

    Public Property ScriptId() As Guid?
    Public Property ScriptName() As String
    Public Property ViewStateId() As String
    Public Property Context() As ContextVariablesDTO

End Class
