Namespace Canvas

  ''' <summary>
  ''' Specifies the supported parameter types.
  ''' </summary>
  Public Enum ParameterType
    ''' <summary>
    ''' Values start at 1; a zero value matches no named member.
    ''' </summary>
    [Boolean] = 1
    [Date] = 2
    [Decimal] = 3
    [Integer] = 4
    [String] = 5
    Report = 6
    RuleScript = 7
    EntityType = 8
    EntityID = 9
    RuleEventType = 10
    ' Another name that the callers use.
    ScriptID = RuleScript
  End Enum

End Namespace
