Option Strict On
Option Explicit On

Imports System


<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
Public Class Authentication

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    Friend Sub New()
        MyBase.New
    End Sub

    Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                resourceMan = New Global.System.Resources.ResourceManager("LorroZa.Web.Resources.Authentication", GetType(Authentication).Assembly)
            End If
            Return resourceMan
        End Get
    End Property

    Public Shared ReadOnly Property AuthModeMismatch() As String
        Get
            Return ResourceManager.GetString("AuthModeMismatch", resourceCulture)
        End Get
    End Property
End Class
