' Builds the view state id and the browser list menu as soon as the page object is constructed,
' using the stored view whose custom id is "Processes".
Imports LorroZa.Core.Queries
Imports LorroZa.Models.Views
Imports Sydatra.Core
Imports Sydatra.Core.Internals
Imports LorroZa.Core

Namespace Processes
Public Class ProcessList
    Inherits Framework.FrameworkPage

#Region "Constructor"

    Public Sub New()
        Populate()
    End Sub

#End Region

    Public Property ViewStateId As String

    Public Property Menu As ViewMenu

    Private Sub Populate()
        ' Setup ID
        Dim id = New ViewStateId(Sydatra.Data.Entities.ElementWithCustomId(Of Core.Queries.View, Integer).Load("Processes").Id)
        ViewStateId = id.GetId()

        ' Setup the menu
        Menu = New ViewMenu(id.GetViewState(), ViewMenu.Configurations.BrowserListView)

    End Sub

End Class
End Namespace
