Imports System.Runtime.CompilerServices
Imports System.Xml

Namespace Extensions

    ''' <summary>
    ''' Reads the value of the first of a set of elements, as the program's XML documents hold
    ''' single optional values in child elements.
    ''' </summary>
    Public Module XElementExtensions

        ''' <summary>
        ''' The value of the first element, or the default where there is none.
        ''' </summary>
        <Extension()>
        Public Function GetString(elements As IEnumerable(Of XElement), Optional def As String = Nothing) As String
            Dim e As XElement = elements.FirstOrDefault()
            Return If(e Is Nothing, def, e.Value)
        End Function

        <Extension()>
        Public Function GetLong(elements As IEnumerable(Of XElement), Optional def As Long? = Nothing) As Long?
            Dim s As String = GetString(elements)
            Return If(String.IsNullOrWhiteSpace(s), def, XmlConvert.ToInt64(s.Trim()))
        End Function

        <Extension()>
        Public Function GetDecimal(elements As IEnumerable(Of XElement), Optional def As Decimal? = Nothing) As Decimal?
            Dim s As String = GetString(elements)
            Return If(String.IsNullOrWhiteSpace(s), def, XmlConvert.ToDecimal(s.Trim()))
        End Function

    End Module

End Namespace
