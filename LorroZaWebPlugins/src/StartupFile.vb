' Wraps a plugin's startup.js output so that its script runs only once PD boots, inside a function
' that receives the plugin object looked up by id. Process has the base class create the
' transpiled file, then rebuilds its text and overwrites it.
Imports System.IO

Public Class StartUpFile
    Inherits PluginFile

    Public Overrides ReadOnly Property Name As String
        Get
            Return "startup.js"
        End Get
    End Property

    Public Overrides ReadOnly Property Directory As String
        Get
            Return Environment.PhysicalPluginDirectoryPath
        End Get
    End Property

    ''' <summary>
    ''' Returns a new instance on each access, so no state carries over between reads.
    ''' </summary>
    Public ReadOnly Shared Property Current(pluginId As String) As StartUpFile
        Get
            Return New StartUpFile(pluginId)
        End Get
    End Property

    Sub New(pluginId As String)
        MyBase.New(pluginId)
    End Sub

    Public Overrides Sub Process()

        CreateTranspiledFile()

        If Exists AndAlso TranspiledExists Then
            Dim builder As New System.Text.StringBuilder()
            Dim content As String = Nothing

            'Get the content
            content = GetContent()

            'Fill out the contents
            With builder

                .Append("PD.onBoot(function (e) { ")
                .Append(vbCrLf)
                .Append("(function (PLUGIN) {")
                .Append(vbCrLf)
                .Append(content)
                .Append(vbCrLf)
                ' The plugin id here comes from Environment.PluginID rather than from the
                ' constructor argument, and it is placed inside a single-quoted JavaScript string.
                .Append("})(PD.Plugins.PluginManager.getPlugin('" & Environment.PluginID & "'));")
                .Append(vbCrLf)
                .Append("})")

            End With

            File.WriteAllText(PhysicalTranspiledPath, builder.ToString)

        End If

    End Sub

End Class
