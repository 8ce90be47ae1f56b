Imports System.Runtime.Serialization

Namespace Canvas

    ''' <summary>
    ''' Binds a property of a component to a canvas variable: the client path names the property
    ''' for the browser, the server path names it for the element on the server.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.example/v6.0.0/canvas")>
    Public NotInheritable Class DynamicProperty

        <DataMember(Order:=0)>
        Public Property VariableID As Guid

        <DataMember(Order:=1, EmitDefaultValue:=False)>
        Public Property ClientPath As String

        <DataMember(Order:=2, EmitDefaultValue:=False)>
        Public Property ServerPath As String

        ''' <summary>
        ''' Whether the property is bound on the server under the given name (case ignored).
        ''' </summary>
        Public Function Matches(name As String) As Boolean
            Return String.Equals(Me.ServerPath, name, StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

End Namespace
