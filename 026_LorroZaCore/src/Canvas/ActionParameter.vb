Imports System.Runtime.Serialization
Imports LorroZa.Services.Canvas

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

    End Class

End Namespace
