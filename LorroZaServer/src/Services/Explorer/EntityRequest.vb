' Loads one entity by ID and captures the current user, admin flag, permission bitmask and system
' flags once, for reuse by later work on that entity. The constructor throws a ServiceException
' when the entity is missing, inactive, in the recycle bin, or when the user lacks View on it or
' on any ancestor. A constructed instance therefore means all of these checks passed.
Imports Sydatra.Server.Services
Imports LorroZa.Core
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Security
Imports LorroZa.Core.Settings

Namespace Services.Explorer

  ''' <summary>
  ''' Function and Operation Requests are used to set variables and load settings
  ''' used by Functions and Operations. This is to keep from reloading them in
  ''' each function or operation.
  ''' </summary>
  Friend NotInheritable Class EntityRequest

#Region " Public Properties "

    Friend Entity As EntityBase

    Friend Expanded As HashSet(Of Integer)

    Friend ReadOnly User As User

    Friend ReadOnly IsAdmin As Boolean

    Friend ReadOnly Permissions As Integer

    Friend ReadOnly SystemFlags As SystemFlags

#End Region

#Region " Constructors "

    Friend Sub New(entityID As Integer)
      Me.Entity = EntityBase.Load(entityID)

      If Me.Entity Is Nothing Then
        Throw New ServiceException(ExplorerErr.CannotLocateEntity, "Entity not found.").AddTag("ID", entityID)
      ElseIf Not Me.Entity.IsActive Then
        ' When IsActive is false, InActive chooses the error. Otherwise the entity is reported as
        ' deleted.
        If Me.Entity.InActive Then
          Throw New ServiceException(ExplorerErr.EntityInActive, "Entity is not active.").AddTag("Type", Me.Entity.Type.Name)
        Else
          Throw New ServiceException(ExplorerErr.EntityDeleted, "Entity is in the Recycle Bin.").AddTag("Type", Me.Entity.Type.Name)
        End If
      End If

      Me.User = User.GetCurrentUser
      Me.IsAdmin = Me.User.IsAdmin(Nothing)
      Me.Permissions = Me.Entity.ACL.GetPermissions(Me.User)
      Me.SystemFlags = SystemFlags.Load
      ' This has to run after Permissions is assigned, because HasPermissions reads that field.
      Me.CheckPermissions()
    End Sub

#End Region

#Region " Public Methods "

    Friend Function GetDefaultFolder() As ExplorerFolder
      Dim folder As ExplorerFolder = Nothing
      If Me.User.Preferences.OpenLastViewedExplorerFolder Then
        folder = Me.User.Preferences.LastViewedExplorerFolder.GetFolder(Me.Entity.Type)
      End If

      ' A missing or inaccessible remembered folder falls back to the first accessible node under
      ' the type's root folder. If there is none, the root itself is returned without an access
      ' check.
      If folder Is Nothing OrElse Not folder.IsAccessible(Me, True) Then
        folder = Me.Entity.Type.RootFolder.GetAccessibleNode(Me)
        If folder Is Nothing Then folder = Me.Entity.Type.RootFolder
      End If

      Return folder
    End Function

    Friend Function HasPermissions(required As Integer) As Boolean
      ' Every required bit must be set. For example, Permissions 5 (binary 101) passes for
      ' required 4 but fails for required 6, since 5 And 6 = 4. A required value of 0 always
      ' passes.
      Return ((Me.Permissions And required) = required)
    End Function

#End Region

#Region " Private Methods "

    Private Sub CheckPermissions()
      If Not Me.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.View) Then Throw New ServiceException(ExplorerErr.NotAccessible, "Target entity not accessible.").AddTag("Type", Me.Entity.Type.Name)

      Dim parent = Me.Entity.GetParent
      ' Walks up GetParent until it returns Nothing and checks View against each ancestor's ACL.
      ' The first ancestor that fails stops the walk.
      Do While parent IsNot Nothing
        parent.ACL.GetPermissions(Me.User)
        If Not parent.ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.View, Me.User) Then Throw New ServiceException(ExplorerErr.NotAccessible, "Ancestor entity not accessible.").AddTag("Type", parent.Type.Name)
        parent = parent.GetParent
      Loop
    End Sub

#End Region

  End Class

End Namespace
