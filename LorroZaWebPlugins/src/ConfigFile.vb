' Rewrites a plugin's config.js output so that its script runs inside a function that receives
' PD.namespace as NAMESPACE. Process first has the base class produce the transpiled file, then
' wraps that content and writes the result back over the transpiled path.
Imports System.IO

Public Class ConfigFile
    Inherits PluginFile

    Public Overrides ReadOnly Property Name As String
        Get
            Return "config.js"
        End Get
    End Property

    Public Overrides ReadOnly Property Directory As String
        Get
            Return Environment.PhysicalPluginDirectoryPath
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh instance on every read, so nothing is cached between calls.
    ''' </summary>
    Public ReadOnly Shared Property Current(pluginId As String) As ConfigFile
        Get
            Return New ConfigFile(pluginId)
        End Get
    End Property

    Sub New(pluginId As String)
        MyBase.New(pluginId)
    End Sub

    Public Overrides Sub Process()

        CreateTranspiledFile()

        ' Both files must exist; otherwise the transpiled output stays as CreateTranspiledFile
        ' left it.
        If Exists AndAlso TranspiledExists Then
            Dim builder As New System.Text.StringBuilder()
            Dim content As String = Nothing

            'Get the content
            content = GetContent()

            'Fill out the contents
            With builder

                .Append("(function (NAMESPACE) {")
                .Append(vbCrLf)
                .Append(content)
                .Append(vbCrLf)
                .Append("})(PD.namespace);")
                .Append(vbCrLf)

            End With

            File.WriteAllText(PhysicalTranspiledPath, builder.ToString)

        End If

    End Sub

End Class
