' Keeps an object together with a copy of it. The copy is made at construction by encoding the
' object to JSON and decoding it back as the same runtime type.
Imports System
Imports Sydatra.Client.Serialization

Namespace Modules
Public Class TargetStates
    
    Private _current As Object
    Private _original As Object

    Public Sub New(original As Object)
        ' This assignment must come before the clone, because CloneTarget reads Original and its
        ' runtime type.
        _original = original
        _current = CloneTarget()
    End Sub

    Public ReadOnly Property Current As Object
        Get
            Return _current
        End Get
    End Property

    Public ReadOnly Property Original As Object
        Get
            Return _original
        End Get
    End Property

    Private Function CloneTarget() As Object
        Return JsonNet.Decode(JsonNet.Encode([Original]), Me.[Original].[GetType]())
    End Function

End Class
End Namespace
