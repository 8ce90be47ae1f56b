' Persists an Arbiter's target as a JSON string. The object constructor records the object's type
' and encodes it, Load decodes only when no target is held yet, and Save and Commit both re-encode
' the current target into Json.
Imports Sydatra.Client
Imports Sydatra.Client.Serialization

Public Class JsonArbiter

    Inherits Arbiter

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(obj As Object)
        MyBase.New(obj.GetType)
        Json = JsonNet.Encode(obj)
    End Sub

    Public Overrides Sub Load()
        If Me.InnerTarget Is Nothing Then
            Me.InnerTarget = JsonNet.Decode(Json, GetTargetType)
        End If
    End Sub

    Public Overrides Sub Save()
        Json = JsonNet.Encode(Me.Target)
    End Sub

    Public Overrides Sub Commit()
        Json = JsonNet.Encode(Me.Target)
    End Sub

    Public Property Json As String
    Public Property Data As String

End Class
