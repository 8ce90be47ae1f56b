' Marks the current thread as running a task for a named user, and when the outermost context on
' that thread is disposed, unbinds the session and clears that mark. IsActive and UserName are
' thread-static, so each thread keeps its own pair. Only the first context created while IsActive
' is false owns them.
Namespace Global.Sydatra.Core

Public NotInheritable Class TaskContext
    Implements IDisposable

    Public Shared Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Friend Set(value As Boolean)
            _isActive = value
        End Set
    End Property

    <ThreadStatic>
    Private Shared _isActive As Boolean

    Public Shared Property UserName As String
        Get
            Return _userName
        End Get
        Friend Set(value As String)
            ' Blank or whitespace-only names are stored as Nothing, so UserName is either Nothing
            ' or holds a visible character.
            If String.IsNullOrWhiteSpace(value) Then
                _userName = Nothing
            Else
                _userName = value
            End If
        End Set
    End Property

    <ThreadStatic>
    Private Shared _userName As String

    Private Disposed As Boolean

    Private OwnsContext As Boolean

    ''' <summary>
    ''' CurrentUser reads the task's user from Tasks.TaskContext, so this context activates that one
    ''' as well.
    ''' </summary>
    Private ReadOnly UserContext As Tasks.TaskContext

    Public Sub New()
        Me.New("SYSTEM")
    End Sub

    Public Sub New(userName As String)
        UserContext = New Tasks.TaskContext(userName)
        ' A nested context on the same thread leaves the outer owner's flag and name in place.
        If Not IsActive Then
            IsActive = True
            OwnsContext = True
            TaskContext.UserName = userName
        End If
    End Sub

    Private Sub Dispose() Implements IDisposable.Dispose
        ' Guards against a second Dispose, or a nested context's Dispose, unbinding the session.
        If Disposed OrElse Not OwnsContext Then Return

        Try
            SessionManager.UnbindSession()
        Finally
            CType(UserContext, IDisposable).Dispose()
            IsActive = False
            UserName = Nothing
            Disposed = True
        End Try
    End Sub

End Class

End Namespace
