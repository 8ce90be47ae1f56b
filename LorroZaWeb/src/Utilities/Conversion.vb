Imports System.Math

Namespace Utilities
    Public Class Conversion
        Enum ByteUnits
            Bytes = 0
            KB = 1
            MB = 2
            GB = 4
            TB = 8
            PB = 16
        End Enum

        ''' <summary>
        ''' Picks the first power of 1024 that brings the value under 1000, then labels it by its
        ''' position among the ByteUnits names. For example, 1536 gives "1.50 KB", and 1000 gives
        ''' "0.98 KB" because 1000 is not under 1000.
        ''' </summary>
        Public Shared Function BytesToUnits(bytes As Long, Optional ByVal formatString As String = "{0} {1}") As String
            Dim unit As Integer = 0
            Dim decimals As Integer
            For i As Integer = 0 To GetType(ByteUnits).GetEnumValues.Length
                If bytes / Pow(1024, i) < 1000 Then
                    unit = i
                    Exit For
                End If
            Next
            ' Plain bytes are shown as whole numbers. Larger units get two decimals with digit
            ' grouping.
            decimals = If(unit > 0, 2, 0)
            Return String.Format(formatString, FormatNumber(bytes / Pow(1024, unit), decimals, , , TriState.True), GetType(ByteUnits).GetEnumNames(unit))
        End Function

    End Class
End Namespace
