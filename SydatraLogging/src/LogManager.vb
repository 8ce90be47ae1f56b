''' <summary>
''' Hands out the program's loggers, by name, by type or by the type of an object.
''' </summary>
Public NotInheritable Class LogManager

    Private Sub New()
    End Sub

    Public Shared Function GetLogger(name As String) As Logger
        Return New Logger(log4net.LogManager.GetLogger(name).Logger)
    End Function

    Public Shared Function GetLogger(type As Type) As Logger
        Return New Logger(log4net.LogManager.GetLogger(type).Logger)
    End Function

    Public Shared Function GetLogger(instance As Object) As Logger
        Return GetLogger(instance.GetType())
    End Function

    Public Shared Function GetLogger(Of T)() As Logger
        Return GetLogger(GetType(T))
    End Function

End Class
