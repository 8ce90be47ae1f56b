' Defines flag values for entity permissions and two masks built from them. Several broad flags
' are unions of narrower bits, so testing a broad flag needs every one of its bits set.
Namespace Internals

  Friend Module EntitySecurity

    '
    ' EntityPermissions:
    '
    ' Read
    ' Write
    ' Delete
    ' Manage
    ' Administrate
    '
    ' EditFormData
    ' AddFiles
    ' AddChildren
    ' DeleteListItem
    ' DeleteFile
    ' ReplaceFile
    '
    ' CreateEntity
    ' ChangePermissions
    ' ChangeEntityStatus
    ' ManageEntities
    '

    Friend Const GetPermissionsMask As Integer = Permissions.Read Or
                         Permissions.Write Or
                         Permissions.Delete Or
                         Permissions.Manage Or
                         Permissions.Administrate Or
                         Permissions.EditFormData Or
                         Permissions.AddChildren Or
                         Permissions.AddFiles Or
                         Permissions.ReplaceFile Or
                         Permissions.DeleteListItem Or
                         Permissions.DeleteFile Or
                         Permissions.CreateEntity Or
                         Permissions.ManageEntities

    ''' <summary>
    ''' This totals 29311. It has the same five broad flags as GetPermissionsMask (225919) but
    ''' leaves out CreateEntity (65536) and ManageEntities (131072).
    ''' </summary>
    Friend Const SetPermissionsMask As Integer = Permissions.Read Or
                         Permissions.Write Or
                         Permissions.Delete Or
                         Permissions.Manage Or
                         Permissions.Administrate

    <Flags()>
    Friend Enum Permissions
      None = 0
      Read = 1
      ''' <summary>
      ''' 14 is EditFormData, AddFiles and AddChildren together (2 + 4 + 8).
      ''' </summary>
      Write = 14
      ''' <summary>
      ''' 112 is DeleteListItem, DeleteFile and ReplaceFile together (16 + 32 + 64).
      ''' </summary>
      Delete = 112
      Manage = 512
      ''' <summary>
      ''' 28672 is ChangePermissions, ChangeEntityStatus and ReparentEntity together (4096 + 8192 +
      ''' 16384).
      ''' </summary>
      Administrate = 28672
      EditFormData = 2
      AddFiles = 4
      AddChildren = 8
      DeleteListItem = 16
      DeleteFile = 32
      ReplaceFile = 64
      ''' <summary>
      ''' ExecuteProcess has the same bit (512) as Manage, so a stored value cannot tell the two
      ''' apart.
      ''' </summary>
      ExecuteProcess = 512
      CreateEntity = 65536

      ChangePermissions = 4096
      ChangeEntityStatus = 8192
      ReparentEntity = 16384
      ManageEntities = 131072
    End Enum

  End Module

End Namespace
