Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Xml

Namespace Extensions

    ''' <summary>
    ''' Writes XML documents as text, indented or on one line.
    ''' </summary>
    Public Module XmlExtensions

        <Extension>
        Public Function Format(doc As XDocument, indent As Boolean) As String
            ' SaveOptions.None indents the output and DisableFormatting writes it as stored;
            ' XDocument.ToString writes no XML declaration either way.
            Return doc.ToString(If(indent, SaveOptions.None, SaveOptions.DisableFormatting))
        End Function

        ''' <summary>
        ''' The settings decide indentation and the declaration; over a StringWriter, a declaration
        ''' names utf-16 as its encoding.
        ''' </summary>
        <Extension>
        Public Function Format(doc As XDocument, settings As XmlWriterSettings) As String
            Using text As New StringWriter()
                Using writer = XmlWriter.Create(text, settings)
                    doc.Save(writer)
                End Using
                ' The inner Using has already disposed the writer, which flushes its buffered
                ' output, so the text is complete here.
                Return text.ToString()
            End Using
        End Function

        <Extension>
        Public Function Format(doc As XmlDocument, indent As Boolean) As String
            ' The declaration is left out, as in the XDocument overload taking a Boolean.
            Dim settings As New XmlWriterSettings With {.Indent = indent, .OmitXmlDeclaration = True}
            Using text As New StringWriter()
                Using writer = XmlWriter.Create(text, settings)
                    doc.Save(writer)
                End Using
                Return text.ToString()
            End Using
        End Function

    End Module

End Namespace
