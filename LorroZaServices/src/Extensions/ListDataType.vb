Imports System
Namespace Extensions
  Public Enum ListDataType

    ''' <summary>
    ''' The enum starts at 1, so the default value 0 names no data type.
    ''' </summary>
    [Date] = 1

    [Decimal]

    [Int32]

    [Int64]

    [String]

    ''' <summary>
    ''' The selection list screen's name for Date.
    ''' </summary>
    [DateTime] = [Date]

  End Enum

End Namespace
