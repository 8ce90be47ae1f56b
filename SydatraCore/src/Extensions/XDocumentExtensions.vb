Imports System.Runtime.CompilerServices
Imports System.Xml

Namespace Extensions

    ''' <summary>
    ''' Converts LINQ to XML documents for the APIs that take an XmlDocument.
    ''' </summary>
    Public Module XDocumentExtensions

        ''' <summary>
        ''' White space is kept, as License keeps it when it verifies a signed document.
        ''' </summary>
        <Extension>
        Public Function ToXmlDocument(doc As XDocument) As XmlDocument
            Dim xml As New XmlDocument With {.PreserveWhitespace = True}
            Using reader As XmlReader = doc.CreateReader()
                xml.Load(reader)
            End Using
            Return xml
        End Function

    End Module

End Namespace
