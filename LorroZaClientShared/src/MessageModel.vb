' Pairs a message with an optional name for display and exposes the client environment's
' authentication mode alongside them.
Imports Sydatra.Client.Environment.ClientEnvironment

Public Class MessageModel
    Public Sub New(message As String)
        Me.Message = message
    End Sub

    Public Sub New(name As String, message As String)
        Me.Name = name
        Me.Message = message
    End Sub

    Public Property Message As String

    Public Property Name As String

    Public ReadOnly Property AuthMode As AuthenticationModes
        Get
            ' Read on each access, not captured at construction.
            Return AuthenticationMode
        End Get
    End Property
End Class
