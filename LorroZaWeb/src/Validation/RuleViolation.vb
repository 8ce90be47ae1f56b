''' <summary>
''' The exception that RuleViolationManager.Throw raises: a broken business rule, shown to the
''' user as a warning (HandleRuleViolation) or, with a key, as a model error (ValidateModelState).
''' </summary>
Public Class RuleViolation
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(key As String, message As String)
        MyBase.New(message)
        Me.Key = key
    End Sub

    Public ReadOnly Property Key As String

    Public ReadOnly Property Code As Integer?

    Public Sub New(serviceError As ServiceError)
        Me.New(serviceError.Message)
        Me.Code = serviceError.Code
    End Sub

    Public Function ToJson() As Object
        Return New With {.key = If(Key, String.Empty), .message = Message}
    End Function

End Class
