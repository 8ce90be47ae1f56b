' Assembly-level attribute that holds a plugin id. The shared ID property reads it back from
' whichever assembly calls the getter, and throws NullReferenceException if that assembly lacks
' the attribute.
Imports System.Reflection

<AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=False)>
Public Class Plugin
    Inherits Attribute

    Public Sub New(id As String)
        _id = id
    End Sub

    Private ReadOnly _id As String = Nothing
    Public Shared ReadOnly Property ID As String
        Get
            Return Assembly.GetCallingAssembly().GetCustomAttribute(Of Plugin)._id
        End Get
    End Property

End Class
