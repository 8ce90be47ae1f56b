' Prepares the page that lists saved views, either personal or global. Populate loads the matching
' system view by its custom id and creates a new view state id for it. It then builds the menu
' from that state and sets the page title.
Imports Sydatra.Core.Internals
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Security
Imports LorroZa.Models.Framework
Imports LorroZa.Web.Shared.Modules.Framework

Namespace Views
    Public Class ViewBrowserList
        Inherits FrameworkPage

        Public Sub New(Optional isPersonalList As Boolean = False)
            Me.IsPersonalList = isPersonalList
            Populate()
        End Sub
        Public Property IsPersonalList As Boolean
        Public Property Menu As ViewMenu
        Public Property ViewStateId As String

        Public ReadOnly Property CurrentUser As User
            Get
                Return User.GetCurrentUser
            End Get
        End Property
        ''' <summary>
        ''' IsPersonalList must be set before this runs, since it picks between the
        ''' ViewBrowserPersonal and ViewBrowserGlobal lists and chooses the title.
        ''' </summary>
        Private Sub Populate()

            ' create system list and view state
            Dim list = Sydatra.Data.Entities.ElementWithCustomId(Of Core.Queries.View, Integer).Load(If(Me.IsPersonalList, "ViewBrowserPersonal", "ViewBrowserGlobal"))

            ' set view state id
            Dim stateId = New ViewStateId(list.Id)
            Me.ViewStateId = stateId.GetId

            ' view menu 
            Me.Menu = New ViewMenu(list.GetState(stateId), ViewMenu.Configurations.BrowserListView)

            ' establish title
            If Me.IsPersonalList Then
                CurrentPage.Instance.Title = "Personal Views"
            Else
                CurrentPage.Instance.Title = "Global Views"
            End If

        End Sub
        ''' <summary>
        ''' Passes the list kind to the client.
        ''' </summary>
        Public Function GetClientInitData() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {
                {"isPersonalList", Me.IsPersonalList}
            }
        End Function
    End Class

End Namespace
