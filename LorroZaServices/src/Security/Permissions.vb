Namespace Security

  ''' <summary>
  ''' Represents the permissions used throughout the system.
  ''' </summary>
  Public NotInheritable Class Permissions

    ''' <summary>
    ''' Permissions only holds the nested permission types, and the private constructor keeps it
    ''' from being instantiated.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Represents the basic permissions.
    ''' </summary>
    Public NotInheritable Class Basic

      ''' <summary>
      ''' Basic is likewise only a holder for its two enums and is never instantiated.
      ''' </summary>
      Private Sub New()

      End Sub

      ''' <summary>
      ''' Represents the basic permissions that can be used with entities.
      ''' </summary>
      <Flags()> _
      Public Enum Entity

        ''' <summary>
        ''' None is zero, so it cannot be tested with And, because x And None is always 0.
        ''' </summary>
        None = 0
        Read = 1
        ''' <summary>
        ''' Write bundles Entity.EditFormData, AddFiles and AddChildren, so 2 Or 4 Or 8 = 14.
        ''' </summary>
        Write = 14
        ''' <summary>
        ''' Delete bundles DeleteListItem, DeleteFile and ReplaceFile, so 16 Or 32 Or 64 = 112.
        ''' </summary>
        Delete = 112
        ''' <summary>
        ''' Manage is ExecuteProcess alone (512).
        ''' </summary>
        Manage = 512
        ''' <summary>
        ''' Administrate bundles ChangePermissions, ChangeEntityStatus and ReparentEntity, so 4096
        ''' Or 8192 Or 16384 = 28672.
        ''' </summary>
        Administrate = 28672
        ''' <summary>
        ''' -1 sets all 32 bits, so FullControl contains every flag, including bit values that no
        ''' member names.
        ''' </summary>
        FullControl = -1

      End Enum

      ''' <summary>
      ''' Represents the basic permissions that can be used with entity types.
      ''' </summary>
      <Flags()> _
      Public Enum EntityType

        None = 0
        Read = 1
        ''' <summary>
        ''' These are the same bits as Basic.Entity, and the Entity and EntityType values below
        ''' 65536 line up bit for bit.
        ''' </summary>
        Write = 14
        Delete = 112
        ''' <summary>
        ''' Unlike Entity.Manage, this adds EntityType.CreateEntity, so 65536 Or 512 = 66048.
        ''' </summary>
        Manage = 66048
        ''' <summary>
        ''' Administrate adds ManageEntities to the three administrative bits, so 131072 Or 4096 Or
        ''' 8192 Or 16384 = 159744.
        ''' </summary>
        Administrate = 159744
        ''' <summary>
        ''' -1 sets every bit, so FullControl also covers CreateEntity and ManageEntities.
        ''' </summary>
        FullControl = -1

      End Enum

    End Class

    ''' <summary>
    ''' Represents the common permissions.
    ''' </summary>
    <Flags()> _
    Public Enum Common

      ''' <summary>
      ''' No permissions are present.
      ''' </summary>
      None = 0

      ''' <summary>
      ''' Represents the ability to read an entity or entity type.
      ''' </summary>
      Read = Entity.Read Or EntityType.Read

      ''' <summary>
      ''' Represents the ability to edit the form data of an entity.
      ''' </summary>
      EditFormData = Entity.EditFormData

      ''' <summary>
      ''' Represents the ability to add one or more files.
      ''' </summary>
      AddFiles = Entity.AddFiles

      ''' <summary>
      ''' Represents the ability to add one or more child entities.
      ''' </summary>
      AddChildren = Entity.AddChildren

      ''' <summary>
      ''' Represents the ability to delete list items of an entity.
      ''' </summary>
      DeleteListItem = Entity.DeleteListItem

      ''' <summary>
      ''' Represents the ability to delete files from an entity.
      ''' </summary>
      DeleteFile = Entity.DeleteFile

      ''' <summary>
      ''' Represents the ability to replace a file in an entity.
      ''' </summary>
      ReplaceFile = Entity.ReplaceFile

      ''' <summary>
      ''' Represents the ability to execute a process against an entity.
      ''' </summary>
      ExecuteProcess = Entity.ExecuteProcess

      ''' <summary>
      ''' Represents the ability to change the permissions of an entity.
      ''' </summary>
      ChangePermissions = Entity.ChangePermissions

      ''' <summary>
      ''' Represents the ability to change the status of an entity..
      ''' </summary>
      ChangeEntityStatus = Entity.ChangeEntityStatus

      ''' <summary>
      ''' Represents the ability to reparent an entity.
      ''' </summary>
      ReparentEntity = Entity.ReparentEntity

      ''' <summary>
      ''' Represents the ability to create an entity.
      ''' </summary>
      CreateEntity = EntityType.CreateEntity

      ''' <summary>
      ''' Represents the ability to manage entities.
      ''' </summary>
      ManageEntities = EntityType.ManageEntities

      ''' <summary>
      ''' Represents the permissions that can be used with groups.
      ''' </summary>
      Mask = Read Or EditFormData Or _
             AddFiles Or AddChildren Or DeleteListItem Or DeleteFile Or ReplaceFile Or _
             ExecuteProcess Or _
             ChangePermissions Or _
             ChangeEntityStatus Or ReparentEntity Or _
             CreateEntity Or ManageEntities

      ''' <summary>
      ''' Represents the full control permissions.
      ''' </summary>
      FullControl = -1

    End Enum

    ''' <summary>
    ''' Represents the permissions that can be used with entities.
    ''' </summary>
    <Flags()> _
    Public Enum Entity

      ''' <summary>
      ''' Represents the ability to read an entity.
      ''' </summary>
      Read = 1

      ''' <summary>
      ''' Represents the ability to edit the form data of an entity.
      ''' </summary>
      EditFormData = 2

      ''' <summary>
      ''' Represents the ability to add one or more files.
      ''' </summary>
      AddFiles = 4

      ''' <summary>
      ''' Represents the ability to add one or more child entities.
      ''' </summary>
      AddChildren = 8

      ''' <summary>
      ''' Represents the ability to delete list items of an entity.
      ''' </summary>
      DeleteListItem = 16

      ''' <summary>
      ''' Represents the ability to delete files from an entity.
      ''' </summary>
      DeleteFile = 32

      ''' <summary>
      ''' Represents the ability to replace a file in an entity.
      ''' </summary>
      ReplaceFile = 64

      ''' <summary>
      ''' Represents the ability to execute a process against an entity.
      ''' </summary>
      ExecuteProcess = 512

      ''' <summary>
      ''' Represents the ability to change the permissions of an entity.
      ''' </summary>
      ChangePermissions = 4096

      ''' <summary>
      ''' Represents the ability to change the status of an entity.
      ''' </summary>
      ChangeEntityStatus = 8192

      ''' <summary>
      ''' Represents the ability to reparent an entity.
      ''' </summary>
      ReparentEntity = 16384

      ''' <summary>
      ''' Represents the ability to edit an entity (the explorer's edit check).
      ''' </summary>
      Write = EditFormData

      ''' <summary>
      ''' Represents the ability to delete list items of an entity.
      ''' </summary>
      Delete = DeleteListItem

      ''' <summary>
      ''' Represents the ability to replace files in an entity.
      ''' </summary>
      ReplaceFiles = ReplaceFile

      ''' <summary>
      ''' Represents the ability to delete files from an entity.
      ''' </summary>
      DeleteFiles = DeleteFile

      ''' <summary>
      ''' Represents the ability to open an entity in the explorer.
      ''' </summary>
      Access = Read

      ''' <summary>
      ''' Represents the ability to view an entity.
      ''' </summary>
      View = Read

    End Enum

    ''' <summary>
    ''' Represents the permissions that can be used with entity types.
    ''' </summary>
    <Flags()> _
    Public Enum EntityType

      ''' <summary>
      ''' Represents the ability to read an entity type.
      ''' </summary>
      Read = 1

      ''' <summary>
      ''' Represents the ability to edit an entity of this type its form data.
      ''' </summary>
      EditFormData = 2

      ''' <summary>
      ''' Represents the ability to add files to this type of entity.
      ''' </summary>
      AddFiles = 4

      ''' <summary>
      ''' Represents the ability to add children of this type of entity.
      ''' </summary>
      AddChildren = 8

      ''' <summary>
      ''' Represents the ability to delete list items of this type of entity.
      ''' </summary>
      DeleteListItem = 16

      ''' <summary>
      ''' Represents the ability to delete files from this type of entity.
      ''' </summary>
      DeleteFile = 32

      ''' <summary>
      ''' Represents the ability to replace files from this type of entity.
      ''' </summary>
      ReplaceFile = 64

      ''' <summary>
      ''' Represents the ability to execute processes against this type of entity.
      ''' </summary>
      ExecuteProcess = 512

      ''' <summary>
      ''' Represents the ability to create entities.
      ''' </summary>
      CreateEntity = 65536

      ''' <summary>
      ''' Represents the ability to change the default permissions that are inherited to entities directly below it.
      ''' </summary>
      ChangePermissions = 4096

      ''' <summary>
      ''' Represents the ability to change the status of an entity. 
      ''' </summary>
      ChangeEntityStatus = 8192

      ''' <summary>
      ''' Represents the ability to reparent entities.
      ''' </summary>
      ReparentEntity = 16384


      ''' <summary>
      ''' Represents the ability to manage entities.
      ''' </summary>
      ManageEntities = 131072

      ''' <summary>
      ''' Represents the ability to view an entity type.
      ''' </summary>
      View = Read

    End Enum

  End Class

End Namespace
