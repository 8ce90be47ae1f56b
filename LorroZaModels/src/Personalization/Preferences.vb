' Exposes the current user's explorer and double-click preferences to a page as plain values.
' Preferences wraps a PreferencesModel. The model copies the user's enum settings into integers
' when it is constructed and casts them back onto the user's preferences in Save. Edits to the
' model's properties reach the user only when Save is called. Both classes fetch the user through
' User.GetCurrentUser each time rather than keeping a reference.
Imports LorroZa.Core.Personalization
Imports LorroZa.Core.Security
Imports LorroZa.Web.Shared.Modules.Framework

Namespace Personalization
Public Class Preferences
    Inherits Framework.FrameworkPage

#Region "Constructor"

    Public Sub New()
        _Data = New PreferencesModel()
        CurrentPage.Instance.Title = "Preferences"
    End Sub

#End Region

#Region "Public Properties"

    Private _Data As PreferencesModel
    Public Property Data As PreferencesModel
        Get
            Return _Data
        End Get
        Set(value As PreferencesModel)
            _Data = value
        End Set
    End Property

    Public ReadOnly Property CurrentUser As User
        Get
            Return User.GetCurrentUser()
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the model, so if Data was replaced through its setter, the replacement's values
    ''' are the ones written.
    ''' </summary>
    Public Sub Save()
        _Data.Save()
    End Sub

#End Region

End Class

Public Class PreferencesModel
    Inherits Framework.FrameworkPage

#Region "Constructor"

    Public Sub New()
        With User.GetCurrentUser
            ' The enums are held as integers so the page works with plain numbers; Save casts them
            ' back to the matching enum types.
            AncestorMode = CType(.Preferences.ExplorerAncestorDisplayMode, Integer)
            GlobalBehavior = CType(.Preferences.GlobalDoubleClickBehavior, Integer)
            ContentListBehavior = CType(.Preferences.ContentListDoubleClickBehavior, Integer)
            OpenLastViewedFolder = .Preferences.OpenLastViewedExplorerFolder
        End With
    End Sub

#End Region

#Region "Public Properties"

    Public Property AncestorMode As Integer

    Public Property GlobalBehavior As Integer

    Public Property ContentListBehavior As Integer

    Public Property OpenLastViewedFolder As Boolean

    Public Sub Save()
        With User.GetCurrentUser()
            .Preferences.ExplorerAncestorDisplayMode = CType(AncestorMode, Services.Personalization.AncestorDisplayMode)
            .Preferences.GlobalDoubleClickBehavior = CType(GlobalBehavior, Services.Personalization.DoubleClickBehavior)
            .Preferences.ContentListDoubleClickBehavior = CType(ContentListBehavior, Services.Personalization.DoubleClickBehavior)
            .Preferences.OpenLastViewedExplorerFolder = OpenLastViewedFolder
        End With
    End Sub

#End Region

End Class
End Namespace
