' Base for request-denial exceptions: it packs an icon, tagline, title and message into
' MessageData and exposes the app-relative message page through RedirectUrl. Subclasses pick the
' resources, may reshape the text by overriding FormatMessage, and may switch off Redirects, which
' starts True.
Imports Sydatra.Client.Environment
Imports LorroZa.Web.Resources

''' <summary>
''' This is a base class for exceptions arising from a user request being denied.
''' </summary>
Public Class UnauthorizedException
    Inherits Exception
    Private _redirects As Boolean = True
    Public Property MessageData As MessageData
    ''' <summary>
    ''' With no arguments the account-required screen resources are used.
    ''' </summary>
    Public Sub New()
        Me.New(
            MessageScreen.ACCOUNT_REQUIRED_ICON,
            MessageScreen.ACCOUNT_REQUIRED_TAGLINE,
            MessageScreen.ACCOUNT_REQUIRED_TITLE,
            MessageScreen.ACCOUNT_REQUIRED_TEXT
        )
    End Sub
    Public Sub New(icon As String, tagline As String, title As String, message As String)
        MyBase.New()
        ' FormatMessage is overridable and called from the constructor, so a subclass override
        ' runs before that subclass's own fields are initialized and must not depend on them.
        Me.MessageData = New MessageData(icon, tagline, title, FormatMessage(message))
    End Sub
    Public Sub New(icon As String, tagline As String, title As String, message As String, params() As String)
        MyBase.New()
        ' The params, such as RoleRequiredException's role name, go to MessageData unformatted;
        ' only message passes through FormatMessage.
        Me.MessageData = New MessageData(icon, tagline, title, FormatMessage(message), params)
    End Sub
    Public ReadOnly Property RedirectUrl As String
        Get
            Return ClientEnvironment.ResolveUrl("~/Shared/Messaging/Message")
        End Get
    End Property
    Public Property Redirects As Boolean
        Get
            Return _redirects
        End Get
        Protected Set(ByVal value As Boolean)
            _redirects = value
        End Set
    End Property
    Protected Overridable Function FormatMessage(message As String) As String
        Return message
    End Function
End Class
