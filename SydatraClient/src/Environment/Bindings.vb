Namespace Environment

    ''' <summary>
    ''' The binders of one scope. A binder is found by its own type or by a type it inherits, so
    ''' GetBinding(Of String, WorkingDirectoryBinding) finds the application's WorkingDirectoryBinder.
    ''' </summary>
    Public MustInherit Class BindingCollection

        Private ReadOnly _bindings As New List(Of BoundProperty)

        Public Sub AddBinding(binding As BoundProperty)
            binding.Scope = Me
            SyncLock _bindings
                _bindings.Add(binding)
            End SyncLock
        End Sub

        Friend Function Find(Of T, TBinder)() As BoundProperty(Of T, TBinder)
            SyncLock _bindings
                For Each binding In _bindings
                    If TypeOf binding Is TBinder Then Return DirectCast(binding, BoundProperty(Of T, TBinder))
                Next
            End SyncLock
            Throw New InvalidOperationException($"No binding for {GetType(TBinder).Name} was added to the client environment.")
        End Function

        Friend MustOverride Function GetSlot(binding As BoundProperty) As BindingSlot

        ''' <summary>
        ''' Forgets the values held, so each is fetched again when next read.
        ''' </summary>
        Friend MustOverride Sub Clear()

    End Class

    ''' <summary>
    ''' Values held for the application's lifetime.
    ''' </summary>
    Public Class GlobalBindingCollection
        Inherits BindingCollection

        Private ReadOnly _slots As New Dictionary(Of BoundProperty, BindingSlot)

        Friend Overrides Function GetSlot(binding As BoundProperty) As BindingSlot
            SyncLock _slots
                Dim slot As BindingSlot = Nothing
                If Not _slots.TryGetValue(binding, slot) Then
                    slot = New BindingSlot
                    _slots.Add(binding, slot)
                End If
                Return slot
            End SyncLock
        End Function

        Friend Overrides Sub Clear()
            SyncLock _slots
                _slots.Clear()
            End SyncLock
        End Sub

    End Class

    ''' <summary>
    ''' Values held for the current request, in the items dictionary that the client environment
    ''' was initialized with.
    ''' </summary>
    Public Class ContextBindingCollection
        Inherits BindingCollection

        Private Shared ReadOnly _key As New Object

        Private Function GetSlots() As Dictionary(Of BoundProperty, BindingSlot)
            Dim items = ClientEnvironment.ContextItems
            Dim slots = TryCast(items(_key), Dictionary(Of BoundProperty, BindingSlot))
            If slots Is Nothing Then
                slots = New Dictionary(Of BoundProperty, BindingSlot)
                items(_key) = slots
            End If
            Return slots
        End Function

        Friend Overrides Function GetSlot(binding As BoundProperty) As BindingSlot
            Dim slots = GetSlots()
            Dim slot As BindingSlot = Nothing
            If Not slots.TryGetValue(binding, slot) Then
                slot = New BindingSlot
                slots.Add(binding, slot)
            End If
            Return slot
        End Function

        Friend Overrides Sub Clear()
            If ClientEnvironment.ContextItems IsNot Nothing Then GetSlots().Clear()
        End Sub

    End Class

    ''' <summary>
    ''' The binders that ClientEnvironment.Initialize receives: Context for values of the current
    ''' request (the signed-in principal and user), Globals for values of the application.
    ''' </summary>
    Public Class BindingPackage

        Public ReadOnly Property Context As New ContextBindingCollection
        Public ReadOnly Property Globals As New GlobalBindingCollection

    End Class

    Public NotInheritable Class GlobalBindings

        Private Sub New()
        End Sub

        Public Shared Function GetBinding(Of T, TBinder)() As BoundProperty(Of T, TBinder)
            Return ClientEnvironment.Package.Globals.Find(Of T, TBinder)()
        End Function

    End Class

    Public NotInheritable Class ContextBindings

        Private Sub New()
        End Sub

        Public Shared Function GetBinding(Of T, TBinder)() As BoundProperty(Of T, TBinder)
            Return ClientEnvironment.Package.Context.Find(Of T, TBinder)()
        End Function

    End Class

    ''' <summary>
    ''' The values that the framework itself reads (ClientEnvironment's properties); the
    ''' application binds each by a subclass.
    ''' </summary>
    Public MustInherit Class AuthenticationModeBinding
        Inherits BoundProperty(Of ClientEnvironment.AuthenticationModes, AuthenticationModeBinding)
    End Class

    Public MustInherit Class BinDirectoryBinding
        Inherits BoundProperty(Of String, BinDirectoryBinding)
    End Class

    Public MustInherit Class PrincipalNameBinding
        Inherits BoundProperty(Of String, PrincipalNameBinding)
    End Class

    Public MustInherit Class RootDirectoryBinding
        Inherits BoundProperty(Of String, RootDirectoryBinding)
    End Class

    Public MustInherit Class VirtualDirectoryBinding
        Inherits BoundProperty(Of String, VirtualDirectoryBinding)
    End Class

    Public MustInherit Class WorkingDirectoryBinding
        Inherits BoundProperty(Of String, WorkingDirectoryBinding)
    End Class

End Namespace
