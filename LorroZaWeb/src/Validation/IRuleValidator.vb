''' <summary>
''' A bound model that checks its own business rules after binding; what it finds goes to
''' RuleViolationManager.ValidationViolations.
''' </summary>
Public Interface IRuleValidator
    Sub Validate()
End Interface
