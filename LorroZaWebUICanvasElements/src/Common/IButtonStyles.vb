' Declares a contract that gives implementers a read-only ButtonStyles value to expose.
Imports LorroZa.Models
Namespace Common


Public Interface IButtonStyles
    ReadOnly Property Styles As ButtonStyles
End Interface
End Namespace
