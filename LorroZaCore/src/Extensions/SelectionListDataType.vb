' Selection list value types, numbered from one; brackets allow keyword names.
Namespace Extensions

    Public Enum SelectionListDataType
        [Date] = 1
        [Decimal] = 2
        [Int32] = 3
        [Int64] = 4
        [String] = 5
    End Enum

End Namespace
