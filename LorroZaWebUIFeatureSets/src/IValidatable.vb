''' <summary>
''' Marks an object that runs its own parameterless validation.
''' </summary>
Public Interface IValidatable

  Sub Validate()

End Interface
