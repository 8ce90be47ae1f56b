Imports System.Web

Imports NHibernate
Imports NHibernate.Engine
Imports NHibernate.Context

Friend NotInheritable Class SessionContext
    Inherits CurrentSessionContext

#Region " Private Fields "

    Private Shared ReadOnly ContextKey As String = GetType(SessionContext).FullName
    ''' <summary>
    ''' ThreadStatic gives each thread its own value. During a web request this field is not used,
    ''' and the Items entry is used instead.
    ''' </summary>
    <ThreadStatic()>
    Private Shared ThreadSession As ISession

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Takes the factory so that NHibernate can construct the context; the factory is not kept.
    ''' </summary>
    Public Sub New(ByVal factory As ISessionFactoryImplementor)
    End Sub

#End Region

#Region " Private Methods "

    Private Function GetSession() As NHibernate.ISession
        Dim Session As ISession
        Dim Context = HttpContext.Current
        If Context IsNot Nothing Then
            Session = CType(Context.Items(ContextKey), ISession)
        Else
            Session = SessionContext.ThreadSession
        End If
        Return Session
    End Function

    Private Sub SetSession(ByVal Session As ISession)
        Dim Context = HttpContext.Current
        If Context IsNot Nothing Then
            Context.Items(ContextKey) = Session
        Else
            SessionContext.ThreadSession = Session
        End If
    End Sub

#End Region

#Region " CurrentSessionContext Implementation "

    Protected Overrides Property Session() As NHibernate.ISession
        Get
            Return GetSession()
        End Get
        Set(ByVal value As ISession)
            SetSession(value)
        End Set
    End Property

#End Region

End Class
