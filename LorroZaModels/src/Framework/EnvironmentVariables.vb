' Gives each web request one shared set of user and environment values. Current creates the object
' on first access within a request and keeps it in HttpContext.Current.Items, so later reads in
' that request reuse it. It needs an active HTTP context.
Imports LorroZa.Client.Shared
Imports System.Web


Namespace Framework
    Public Class EnvironmentVariables
        Private Const ENVIRONMENT_VARIABLES As String = "ENVIRONMENT_VARIABLES"


        Public Sub New()
            Me.UserId = ClientEnvironment.User.ID
            Me.UserName = ClientEnvironment.User.Name
            ' Slashes are trimmed from both ends, so "/app/" becomes "app".
            Me.VirtualDirectory = Sydatra.Client.Environment.ClientEnvironment.VirtualDirectory.Trim("/"c)
        End Sub

        Public Property UserId As Integer
        Public Property UserName As String

        Public Property VirtualDirectory As String


        Public Shared ReadOnly Property Current As EnvironmentVariables
            Get
                EnsureEnvironmentVariables()
                Return DirectCast(HttpContext.Current.Items(ENVIRONMENT_VARIABLES), EnvironmentVariables)
            End Get
        End Property

        ''' <summary>
        ''' Exposes the three values under fixed upper-case keys.
        ''' </summary>
        Public Function ToDictionary() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {
            {"USER_ID", Me.UserId},
            {"USER_NAME", Me.UserName},
            {"VIRTUAL_DIRECTORY", Me.VirtualDirectory}
        }
        End Function

        Private Shared Sub EnsureEnvironmentVariables()
            If HttpContext.Current.Items(ENVIRONMENT_VARIABLES) Is Nothing Then
                HttpContext.Current.Items.Add(ENVIRONMENT_VARIABLES, New EnvironmentVariables)
            End If
        End Sub
    End Class
End Namespace
