Namespace Tasks

    ''' <summary>
    ''' What a controller answers when it starts a server task: the task's id, which the browser
    ''' then polls at the task controller's Status, and the alerts (task alert code to the client
    ''' dialog that shows it) that a subclass registers.
    ''' </summary>
    Public Class TaskStart

        Private ReadOnly _alerts As New Dictionary(Of Integer, String)

        Public Sub New(taskId As Guid)
            Me.TaskID = taskId
            RegisterAlerts()
        End Sub

        Public ReadOnly Property TaskID As Guid

        Public ReadOnly Property Alerts As Dictionary(Of Integer, String)
            Get
                Return _alerts
            End Get
        End Property

        ''' <summary>
        ''' Called by the constructor; a subclass adds its alerts here.
        ''' </summary>
        Protected Overridable Sub RegisterAlerts()
        End Sub

    End Class

End Namespace
