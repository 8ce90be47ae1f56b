' Holds the document's rule script reference and the serialized context values. Design loading
' fills the script name and view state ID, which are not serialized.
Imports System.Runtime.Serialization
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Rules

Namespace Canvas

    <DataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas")>
    Public NotInheritable Class DocumentScript

        <DataMember(Order:=1, EmitDefaultValue:=False)>
        Public Property ScriptID As Guid?

        <DataMember(Order:=2)>
        Public Property Context As New ContextVariableMap

        Public Property ScriptName As String

        Public Property ViewStateID As String

        ''' <summary>
        ''' If the stored ScriptID no longer loads, both the ID and the name are cleared, which
        ''' drops the reference. ViewStateID is set whether or not a script exists.
        ''' </summary>
        Friend Sub LoadDesign()
            If Me.ScriptID.HasValue Then
                Dim script = RuleScript.Load(Me.ScriptID.Value)
                If script Is Nothing Then
                    Me.ScriptID = Nothing
                    Me.ScriptName = Nothing
                Else
                    Me.ScriptName = script.Name
                End If
            End If

            ' View State Selection
            Me.ViewStateID = ViewCache.GetViewStateID("RuleScriptSelection", Nothing)
        End Sub

    End Class

End Namespace
