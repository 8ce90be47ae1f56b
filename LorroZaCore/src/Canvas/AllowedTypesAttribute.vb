' Marks an element class with the canvas types it may appear on. IsAllowed reads this mark through
' reflection and treats an unmarked class as allowed on every canvas type.
Imports System.Reflection

Namespace Canvas

    ''' <summary>
    ''' Identifies a the Canvas types that an element is allowed on.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
    Public NotInheritable Class AllowedTypesAttribute
        Inherits Attribute

        Public ReadOnly Property Types As New HashSet(Of Services.Canvas.CanvasType)

        ''' <summary>
        ''' At least one type is required, and repeated types collapse into a single entry of the
        ''' set.
        ''' </summary>
        Public Sub New(type1 As Services.Canvas.CanvasType, ParamArray types() As Services.Canvas.CanvasType)
            Me.Types.Add(type1)
            For Each t In types
                Me.Types.Add(t)
            Next
        End Sub

        ''' <summary>
        ''' Only an attribute declared on the element's own runtime class counts, because inherited
        ''' attributes are neither applied nor looked up.
        ''' </summary>
        Friend Shared Function IsAllowed(e As Element, [type] As Services.Canvas.CanvasType) As Boolean
            If Not e.GetType.IsDefined(GetType(AllowedTypesAttribute)) Then
                Return True
            End If

            Dim attr = e.GetType.GetCustomAttribute(Of AllowedTypesAttribute)(False)
            Return attr.Types.Contains([type])
        End Function

    End Class

End Namespace
