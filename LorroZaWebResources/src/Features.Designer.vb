Option Strict On
Option Explicit On

Imports System


''' <summary>
''' The labels and descriptions of the feature sets' editors, looked up by the resource resolvers of
''' the features that name this class (ResourceAssignment); a missing key leaves an editor's own name.
''' </summary>
<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
Public Class Features

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Friend Sub New()
        MyBase.New
    End Sub

    Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                resourceMan = New Global.System.Resources.ResourceManager("LorroZa.Web.Resources.Features", GetType(Features).Assembly)
            End If
            Return resourceMan
        End Get
    End Property

    Public Shared ReadOnly Property ViewPersonal() As String
        Get
            Return ResourceManager.GetString("ViewPersonal")
        End Get
    End Property
End Class
