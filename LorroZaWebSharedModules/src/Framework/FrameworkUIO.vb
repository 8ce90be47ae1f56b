' Plain data classes that make up the framework snapshot mapped from the service data.
' FrameworkUIO carries the application details, the current user, the authentication flags, entity
' types, recent entities and views, views and profile. ItemUIO entries hold an id, a name and a
' description.
Imports LorroZa.Web.Shared.Modules.EntityTypes
Imports LorroZa.Web.Shared.Modules.Profiles
Imports LorroZa.Web.Shared.Modules.Views

Namespace Framework
    Public NotInheritable Class CurrentUserUIO
        Public Property Id As Integer
        Public Property AccountName As String
        Public Property DisplayName As String
        Public Property IsAdmin As Boolean
    End Class

    Public NotInheritable Class LoginThemeUIO
        Public Property BackgroundColor As String
        Public Property BackgroundImage As String
        Public Property TextColor As String
    End Class

    Public NotInheritable Class FrameworkUIO
        Public Property ApplicationName As String

        Public Property ApplicationId As String

        Public Property CurrentUser As CurrentUserUIO

        ''' <summary>
        ''' The list properties start as empty lists, while Views, CurrentUser and Profile stay
        ''' Nothing until they are assigned.
        ''' </summary>
        Public Property EntityTypes As New EntityTypeCollection()

        Public Property IsLocalAuth As Boolean

        Public Property IsNewAdminsOnly As Boolean

        Public Property RecentEntities As New ItemCollectionUIO

        Public Property RecentViews As New ItemCollectionUIO

        Public Property SupportUrl As String

        Public Property Views As ViewCollectionUIO

        Public Property Profile As Profile
    End Class

    Public NotInheritable Class ItemUIO
        Public Property Id As String

        Public Property Name As String

        Public Property Description As String
    End Class

    ''' <summary>
    ''' A list subclass that adds no members of its own.
    ''' </summary>
    Public NotInheritable Class ItemCollectionUIO
        Inherits List(Of ItemUIO)
    End Class
End Namespace
