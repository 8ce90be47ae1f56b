' Defines a one-method contract that hands a ScriptContext to implementing objects.
Imports LorroZa.Core.Script

Namespace Forms
Public Interface IContextField
    Sub SetContextValue(ctx As ScriptContext)
End Interface
End Namespace
