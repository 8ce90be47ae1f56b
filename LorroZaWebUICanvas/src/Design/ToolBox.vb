' Shared catalogue of toolbox items. On first access, Items scans assemblies marked with
' CanvasElementAssembly, creates one instance of each concrete ToolBoxItem type and caches the
' list for the process; GetItems then filters that list by canvas type.
Imports Sydatra.Client
Imports LorroZa.Services.Canvas

Namespace Design
Public Class ToolBox
    Private Shared _items As List(Of ToolBoxItem)
    Private Shared ReadOnly _itemsLock As New Object()
    Public Shared ReadOnly Property Items() As List(Of ToolBoxItem)
        Get
            EnsureItems()
            Return _items
        End Get
    End Property

    Public Shared Function GetItems(canvasType As CanvasType) As List(Of ToolBoxItem)
        ' A new list on each call, so callers may change it without touching the cache.
        Dim allowed = New List(Of ToolBoxItem)()
        For Each item In Items
            If RestrictToCanvasTypes.IsAllowed(item,canvasType) Then
                allowed.Add(item)
            End If
        Next
        Return allowed
    End Function

    Private Shared Sub EnsureItems()
        ' The lock makes the scan run once even when first accesses race.
        SyncLock _itemsLock
        If _items Is Nothing Then
            Dim assemblies = Environment.ClientEnvironment.Assemblies.GetAssembliesWithAttribute(Of CanvasElementAssembly)()
            _items = New List(Of ToolBoxItem)()
            For Each asm In assemblies
                For Each Type In asm.GetTypes
                    If Type.IsAbstract = False AndAlso GetType(ToolBoxItem).IsAssignableFrom(Type) Then
                        ' Each concrete item type needs a public parameterless constructor for
                        ' this to succeed.
                        _items.Add(DirectCast(Activator.CreateInstance(Type), ToolBoxItem))
                    End If
                Next
            Next
        End If
        End SyncLock
    End Sub
End Class

End Namespace
