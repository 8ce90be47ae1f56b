' Reads resources embedded in the assembly of a given type, scoped by that type's namespace and
' using only the file-name part of the supplied path. The text and XML helpers both open their
' stream through GetStream and dispose of it after reading. The generic overloads simply pass
' GetType(T).
Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports System.Xml.Linq

Namespace Internals

    Public NotInheritable Class ResourceLoader

        Public Shared Function GetContent(Of T)(ByVal path As String) As String
            Return GetContent(GetType(T), path)
        End Function

        Public Shared Function GetContent(ByVal type As Type, ByVal path As String) As String
            Using st As Stream = GetStream(type, path)
                Using sr As New StreamReader(st)
                    Return sr.ReadToEnd()
                End Using
            End Using
        End Function

        Public Shared Function GetDocument(Of T)(ByVal path As String) As XDocument
            Return GetDocument(GetType(T), path)
        End Function

        Public Shared Function GetDocument(ByVal type As Type, ByVal path As String) As XDocument
            Using st As Stream = GetStream(type, path)
                Using xr As XmlReader = XmlReader.Create(st)
                    Return XDocument.Load(xr)
                End Using
            End Using
        End Function

        Public Shared Function GetStream(Of T)(ByVal path As String) As Stream
            Return GetStream(GetType(T), path)
        End Function

        ''' <summary>
        ''' The stream returned here is not disposed, so the caller must dispose of it.
        ''' </summary>
        Public Shared Function GetStream(ByVal type As Type, ByVal path As String) As Stream
            ' This overload prefixes the type's namespace, so "res/Config.xml" is looked up as
            ' "<namespace>.Config.xml" and any folder part is dropped.
            Dim st As Stream = type.Assembly.GetManifestResourceStream(type, System.IO.Path.GetFileName(path))
            ' A missing resource comes back as Nothing, which is turned into an exception carrying
            ' the original path.
            If st Is Nothing Then Throw New FileNotFoundException("Embedded resource not found!", path)
            Return st
        End Function

    End Class

End Namespace
