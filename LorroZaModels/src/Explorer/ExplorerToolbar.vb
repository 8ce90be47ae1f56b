' Toolbar subclass that is compiled only when the BUILD constant is not "Wellspring". Its
' constructor marks the instance as an explorer toolbar, and it carries boolean switches that turn
' optional explorer features on or hide the download button.
Imports LorroZa.Web.Shared.Modules
Imports System.Web.Mvc
Imports LorroZa.Core.Explorer
Imports LorroZa.Web
Imports LorroZa.Core.Definitions
Imports System.Web

#If BUILD <> "Wellspring" Then

Namespace Explorer
    Public Class ExplorerToolbar
        Inherits Toolbar

        Public Sub New()
            MyBase.New()
            Me.IsExplorerToolbar = True
        End Sub

        Public Property EnableRecalculationSupport As Boolean
        Public Property EnableFavoritesSupport As Boolean
        Public Property EnableActivationSupport As Boolean
        Public Property EnableProcessSetsSupport As Boolean
        Public Property IsDownloadButtonHidden As Boolean

    End Class

End Namespace


#End If
