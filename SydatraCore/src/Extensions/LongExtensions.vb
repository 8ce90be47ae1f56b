Namespace Extensions
Public Module LongExtensions
    ''' <summary>
    ''' Returns the longest functional textual representation of the number of bytes
    ''' specified. For larger integers, rounds down to units of measure
    ''' beginning with the Kilobyte.
    ''' </summary>
    ''' <param name="bytes">The number of bytes</param>
    ''' <returns>Formatted for one of B, KB, MB, GB, TB or PB</returns>
    <System.Runtime.CompilerServices.Extension>
    Public Function FormatBytes(bytes As Long) As String
        ' Thresholds are powers of 1024, tested largest first, so 1536 gives "1.50 KB"; negative
        ' counts fall through to Bytes.
        If (bytes >= 1125899906842624) Then
            Return String.Format("{0:N2} PB", bytes / 1125899906842624.0)
        ElseIf (bytes >= 1099511627776) Then
            Return String.Format("{0:N2} TB", bytes / 1099511627776.0)
        ElseIf (bytes >= 1073741824) Then
            Return String.Format("{0:N2} GB", bytes / 1073741824.0)
        ElseIf (bytes >= 1048576) Then
            Return String.Format("{0:N2} MB", bytes / 1048576.0)
        ElseIf (bytes >= 1024) Then
            ' In VB, / yields a Double, so the fraction is kept.
            Return String.Format("{0:N2} KB", bytes / 1024)
        Else
            Return String.Format("{0:N} Bytes", bytes)
        End If
    End Function
End Module
End Namespace
