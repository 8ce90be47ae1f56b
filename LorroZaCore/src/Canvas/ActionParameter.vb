Imports System.Runtime.Serialization
Imports LorroZa.Services.Canvas
Imports Sydatra.Core.Extensions

Namespace Canvas

    ''' <summary>
    ''' A named value handed to a canvas action.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.example/v6.0.0/canvas")>
    Public NotInheritable Class ActionParameter

        <DataMember(Order:=0)>
        Public Property Name As String

        <DataMember(Order:=1)>
        Public Property Type As ParameterType

        <DataMember(Order:=2, EmitDefaultValue:=False)>
        Public Property Label As String

        <DataMember(Order:=3, EmitDefaultValue:=False)>
        Public Property Value As Object

        ''' <summary>
        ''' False when the name, label or a text value holds markup.
        ''' </summary>
        Public Function IsValid() As Boolean
            Return Not {Name, Label, TryCast(Value, String)}.ContainsMarkup()
        End Function

        ''' <summary>
        ''' Replaces the tags of a text value with the context's values.
        ''' </summary>
        Public Sub LoadActual(ctx As ICanvasContext, e As Element, prefix As String)
            If Type = ParameterType.String AndAlso TypeOf Value Is String Then
                Value = ctx.ReplaceTags(CStr(Value), e, prefix)
            End If
        End Sub

        ''' <summary>
        ''' Adds an error to the element when a script parameter names no script.
        ''' </summary>
        Public Sub LoadDesign(e As Element, prefix As String, code As Integer)
            Dim id As Guid
            If Type = ParameterType.RuleScript AndAlso Guid.TryParse(CStr(Value), id) AndAlso Rules.RuleScript.Load(id) Is Nothing Then
                e.AddError(code, "{0}: script of parameter {1} not found.", prefix, Name)
            End If
        End Sub

    End Class

End Namespace
