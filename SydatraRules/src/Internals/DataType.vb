' Lists the six value kinds a term or a list can report.
Namespace Internals
  Public Enum DataType
    [Boolean]
    [Date]
    [Decimal]
    [Integer]
    [Long]
    [String]
  End Enum
End Namespace
