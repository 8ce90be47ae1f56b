Imports System.Runtime.Serialization
Imports System.Xml
Imports LorroZa.Services.Personalization

Namespace Personalization

    ''' <summary>
    ''' How a user wants XML (rule scripts) laid out: indented with tabs or a number of spaces,
    ''' and whether each attribute starts a new line.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.example/v5.2/Core")>
    Public NotInheritable Class XmlFormatSettings

        <DataMember(Order:=1)>
        Public Property IndentChars As IndentChars = IndentChars.Spaces

        <DataMember(Order:=2)>
        Public Property IndentSpaces As Integer = 2

        <DataMember(Order:=3)>
        Public Property NewLineOnAttributes As Boolean

        ''' <summary>
        ''' The writer settings for these choices; without indent the XML is written on one line.
        ''' </summary>
        Public Function GetSettings(indent As Boolean) As XmlWriterSettings
            Dim settings As New XmlWriterSettings With {.OmitXmlDeclaration = True, .Indent = indent}
            If indent Then
                settings.IndentChars = If(Me.IndentChars = IndentChars.Tabs, vbTab, New String(" "c, Math.Max(Me.IndentSpaces, 0)))
                settings.NewLineOnAttributes = Me.NewLineOnAttributes
            End If
            Return settings
        End Function

    End Class

End Namespace
