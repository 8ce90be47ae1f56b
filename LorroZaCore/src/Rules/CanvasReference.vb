Imports LorroZa.Services.Canvas

Namespace Rules

    ''' <summary>
    ''' A canvas, or an element of it, whose rules use a script: one row of the
    ''' RuleScript.GetCanvasReferences and RuleScript.GetElementReferences queries.
    ''' </summary>
    Public NotInheritable Class CanvasReference
        Public Property ScriptID As Guid
        Public Property DocumentID As Guid
        Public Property ElementID As Guid?
        Public Property ElementType As String
        Public Property TypeID As Integer
        Public Property TypeName As String
        Public Property FormName As String
        Public Property CanvasType As CanvasType
    End Class

End Namespace
