Namespace Tasks

    ''' <summary>
    ''' Executes a given action within a task-specific context
    ''' that could be used to determine the current user or job.
    ''' <para/>
    ''' The <see cref="IsActive"/> and <see cref="UserName"/> properties
    ''' should be used only in the code executed in place of the passed
    ''' in delegate. Everywhere else the returned value is unpredictable,
    ''' and perhaps this is not what we want.
    ''' </summary>
    Public NotInheritable Class TaskContext
        Implements IDisposable

        ''' <summary>
        ''' Each thread has its own copy, starting at False and Nothing. Another thread never sees
        ''' these values.
        ''' </summary>
        <ThreadStatic>
        Private Shared _isActive As Boolean

        <ThreadStatic>
        Private Shared _userName As String

        Private Disposed As Boolean

        ''' <summary>
        ''' Determine whether this thread is currently running
        ''' in the task-specific context.
        ''' <para/>
        ''' Not meant to be used anywhere else but within
        ''' a this class.
        ''' </summary>
        Public Shared Property IsActive As Boolean
            Get
                Return TaskContext._isActive
            End Get
            Friend Set(ByVal value As Boolean)
                TaskContext._isActive = value
            End Set
        End Property

        ''' <summary>
        ''' Retrieves an unique username identifying the current
        ''' <see cref="System.Threading.Thread"/> if the thread
        ''' is in task context, or returns null.
        ''' <para/>
        ''' Not meant to be set on any other instance than on
        ''' a <see cref="TaskContext"/> class.
        ''' </summary>
        Public Shared Property UserName As String
            Get
                Return TaskContext._userName
            End Get
            Friend Set(value As String)
                ' Blank names are stored as Nothing, so a context created with "  " is active but
                ' has no user.
                If String.IsNullOrWhiteSpace(value) Then
                    TaskContext._userName = Nothing
                Else
                    TaskContext._userName = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Activates the context with default a 'SYSTEM' username.
        ''' <para/>
        ''' For a more detailed description, please have a look
        ''' at: <see cref="TaskContext(String)"/>.
        ''' </summary>
        Public Sub New()
            Me.New("SYSTEM")
        End Sub

        ''' <summary>
        ''' Activates the task-specific context by setting the
        ''' corresponding properties.
        ''' <para/>
        ''' Once a context is active within a <see cref="System.Threading.Thread"/>
        ''' more contexts, in fact, are not allowed to be defined
        ''' nested. That is, upon activation, this class protects
        ''' updating the properties if already set.
        ''' </summary>
        ''' <param name="userName">The current user assigned to the
        ''' task that will run within the task-specific context.</param>
        Public Sub New(ByVal userName As String)
            ' An inner context on an already active thread leaves the outer user unchanged.
            If Not TaskContext.IsActive Then
                TaskContext.IsActive = True
                TaskContext.UserName = userName
            End If
        End Sub

        ''' <summary>
        ''' Resets both <see cref="IsActive"/> and <see cref="UserName"/>
        ''' properties.
        ''' </summary>
        Private Sub IDispose_Dispose() Implements IDisposable.Dispose
            ' Resets the thread that calls Dispose, whether or not this instance did the
            ' activation. The Disposed flag makes repeated calls no-ops.
            If Me.Disposed = False Then
                TaskContext.IsActive = False
                TaskContext.UserName = Nothing
                Me.Disposed = True
            End If
        End Sub

    End Class

End Namespace
