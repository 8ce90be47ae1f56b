' Prepares the page model for browsing one saved view. The constructor stores the view state and
' rejects missing or non-public views. It then builds the menu and view details, records the view
' among the user's recent views and sets the page title. Every later step reads the view through
' ViewState, so the state must be stored first.
Imports Sydatra.Core.Internals
Imports LorroZa.Core
Imports LorroZa.Core.Security
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Personalization
Imports LorroZa.Models.Framework
Imports LorroZa.Services.Views
Imports LorroZa.Web
Imports LorroZa.Web.MVC.Framework

Namespace Views
    Public Class ViewBrowser
        Inherits FrameworkPage

        Public Sub New(state As ViewState)

            ' establish view state
            Me.ViewState = state

            ' ensure viewstate and access
            ViewStateCheck()

            ' save view state id
            Me.ViewStateId = Me.ViewState.ViewStateId

            ' view menu 
            Me.Menu = New ViewMenu(Me.ViewState, ViewMenu.Configurations.BrowserView)

            ' view details
            Me.ViewProperties = New ViewModel(Me.ViewState)

            ' keep track of views clicked on
            AddToRecentViews()

            AddTitle()

        End Sub
        Private Property ViewState As ViewState
        Private ReadOnly Property IsUserView As Boolean
            Get
                Return Me.ViewState.View.Type = ViewType.User
            End Get
        End Property
        Private ReadOnly Property IsOwnerAccessing As Boolean
            Get
                Return Me.ViewState.View.Owner.Id = User.GetCurrentUser().Id
            End Get
        End Property
        Public Property Menu As ViewMenu
        Public Property ViewStateId As String
        Public Property ViewProperties As New ViewModel

        Public ReadOnly Property CurrentUser As User
            Get
                Return User.GetCurrentUser
            End Get
        End Property
        ''' <summary>
        ''' Sends no initial data to the client.
        ''' </summary>
        Public Function GetClientInitData() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object)
        End Function
        ''' <summary>
        ''' Access is allowed when the view is public, or when it is a user view owned by the
        ''' current user. A private global view is refused to everyone, and a private user view to
        ''' everyone but its owner.
        ''' </summary>
        Private Sub ViewStateCheck()

            ' if state passed, ensure passed state exists
            If Me.ViewState Is Nothing Then
                RuleViolationManager.Throw("The view you are attempting to access no longer exists.", "")
            End If

            ' ensure we have access to the view
            If (Not IsUserView AndAlso Not Me.ViewState.View.IsPublic) _
                OrElse (IsUserView AndAlso Not IsOwnerAccessing AndAlso Not Me.ViewState.View.IsPublic) Then
                RuleViolationManager.Throw("The view you are attempting to access has not been made public.", "")
            End If

        End Sub
        ''' <summary>
        ''' Inserts the view id into the current user's recent-views preference on every
        ''' construction.
        ''' </summary>
        Private Sub AddToRecentViews()
            CurrentUser _
                .Preferences.RecentViews.Insert(Me.ViewState.View.Id)
        End Sub
        Private Sub AddTitle()

            ' Select Case True takes the first true branch. For a user view named Sales that
            ' someone else owns, the title becomes Shared Views > Sales. Any non-user view falls
            ' through to Global Views.
            Select Case True
                Case (IsUserView AndAlso IsOwnerAccessing)
                    [Shared].Modules.Framework.CurrentPage.Instance.Title = String.Format("{0} > {1}", "Personal Views", Me.ViewState.View.Name)
                Case (IsUserView AndAlso Not IsOwnerAccessing)
                    [Shared].Modules.Framework.CurrentPage.Instance.Title = String.Format("{0} > {1}", "Shared Views", Me.ViewState.View.Name)
                Case Else
                    [Shared].Modules.Framework.CurrentPage.Instance.Title = String.Format("{0} > {1}", "Global Views", Me.ViewState.View.Name)
            End Select

        End Sub
    End Class
End Namespace
