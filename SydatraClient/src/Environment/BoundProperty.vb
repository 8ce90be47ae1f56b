Namespace Environment

    ''' <summary>
    ''' A value of the client environment that a binder fetches (Bind) when it is first read, and
    ''' again whenever ShouldAttemptBind answers True for the value held. Where the value is held
    ''' depends on the collection that the binder is added to: the application (Globals) or the
    ''' current request (Context).
    ''' </summary>
    Public MustInherit Class BoundProperty

        Friend Property Scope As BindingCollection

        Friend Sub New()
        End Sub

    End Class

    Public MustInherit Class BoundProperty(Of T, TBinder)
        Inherits BoundProperty

        Protected MustOverride Function Bind() As T

        ''' <summary>
        ''' By default a value is fetched again while it is Nothing.
        ''' </summary>
        Protected Overridable Function ShouldAttemptBind(value As T) As Boolean
            Return value Is Nothing
        End Function

        Public ReadOnly Property Value As T
            Get
                If Scope Is Nothing Then Throw New InvalidOperationException($"{Me.GetType().Name} is not bound: add it to the client environment's binding package.")
                Dim slot = Scope.GetSlot(Me)
                SyncLock slot
                    If Not slot.IsBound OrElse ShouldAttemptBind(DirectCast(slot.Value, T)) Then
                        slot.Value = Bind()
                        slot.IsBound = True
                    End If
                    Return DirectCast(slot.Value, T)
                End SyncLock
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The value held for one binder.
    ''' </summary>
    Friend Class BindingSlot
        Public IsBound As Boolean
        Public Value As Object
    End Class

End Namespace
