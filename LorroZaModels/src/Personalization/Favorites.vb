' Framework page model for the favorites view. Constructing it sets the page title and resolves a
' view state id for the view named "Favorites". Its client data pairs that id with the current
' user's favorites lists, which are fetched fresh on each call.
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Security
Imports Sydatra.Core
Imports LorroZa.Web.Shared.Modules
Imports LorroZa.Web.Shared.Modules.Framework
Imports System.Web.HttpContext
Imports LorroZa.Models.Framework

Namespace Personalization
    Public Class Favorites
        Inherits FrameworkPage

        Public Sub New()
            Me.Populate()
            CurrentPage.Instance.Title = "Favorites"
        End Sub

        Public Property ViewStateId As String
        Public ReadOnly Property CurrentUser As User
            Get
                Return Core.Security.User.GetCurrentUser
            End Get
        End Property

        Public Overloads Function GetClientInitData() As Generic.Dictionary(Of String, Object)
            Return New Generic.Dictionary(Of String, Object) From {
                {"lists", FavoriteListModel.List},
                {"viewStateId", Me.ViewStateId}
            }
        End Function

        Private Sub Populate()
            Me.ViewStateId = New Views.ViewStateId(Core.Queries.View.Load("Favorites").Id).GetId
        End Sub

    End Class
End Namespace
