' Class attribute limiting which canvas types a toolbox item appears on; items without it are
' allowed on every type, and ToolBox.GetItems filters through IsAllowed.
Imports System.Reflection
Imports LorroZa.Services.Canvas

Namespace Design
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=false, Inherited:=false)> _
Public NotInheritable Class RestrictToCanvasTypes
    Inherits Attribute

    Private _Types As New HashSet(Of CanvasType)
    Public ReadOnly Property Types As HashSet(Of CanvasType)
        Get
            Return _Types
        End Get
    End Property

    ''' <summary>
    ''' Requiring type1 guarantees at least one type; repeats collapse in the set.
    ''' </summary>
    Public Sub New(type1 As CanvasType, ParamArray types() As CanvasType)
        Me.Types.Add(type1)
        For Each type In types
           Me.Types.Add(type)
        Next
    End Sub

    Friend Shared Function IsAllowed(t As ToolBoxItem, type As CanvasType) As Boolean
        If Not t.GetType().IsDefined(GetType(RestrictToCanvasTypes))
            Return True 
        End If
        ' With Inherited set to False, a subclass of a restricted item is unrestricted unless it
        ' carries its own attribute.
        Return t.GetType().GetCustomAttribute(Of RestrictToCanvasTypes)(False).Types.Contains(type)
    End Function

End Class
End Namespace
