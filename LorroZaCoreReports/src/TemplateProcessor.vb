' Renders Handlebars template text against a context object, using one compiler built once by the
' shared constructor with JSON support and prefixed helpers.
Imports HandlebarsDotNet
Imports HandlebarsDotNet.Extension.NewtonsoftJson
Imports HandlebarsDotNet.Helpers

Namespace Global.LorroZa.Core.Templating

Public NotInheritable Class TemplateProcessor

    Private Shared ReadOnly Compiler As IHandlebars

    Shared Sub New()
        Compiler = InitCompiler()
    End Sub

    ''' <summary>
    ''' Compiles the content again on every call, then renders it with no extra data object.
    ''' </summary>
    Public Shared Function Apply(content As String, context As Object) As String
        Return Compile(content).Invoke(context, Nothing)
    End Function

    Private Shared Function Compile(content As String) As HandlebarsTemplate(Of Object, Object)
        Return Compiler.Compile(content)
    End Function

    Private Shared Function InitCompiler() As IHandlebars
        Dim instance = Handlebars.CreateSharedEnvironment(InitConfiguration())

        ' Helper names get the "core" prefix, so templates must use that prefix to call them.
        HandlebarsHelpers.Register(instance, Sub(options) options.Prefix = "core")

        Return instance
    End Function

    Private Shared Function InitConfiguration() As HandlebarsConfiguration
        ' Lets templates read Newtonsoft JSON values, such as JObject contexts.
        Return New HandlebarsConfiguration().UseNewtonsoftJson()
    End Function

End Class

End Namespace
