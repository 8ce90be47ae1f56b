Namespace Security

    ''' <summary>
    ''' The permissions that the explorer and the forms check on an ACL, as the bits of
    ''' LorroZa.Services.Security.Permissions.
    ''' </summary>
    Public Enum SecurityPermission

        ''' <summary>
        ''' The ability to create entities of an entity type.
        ''' </summary>
        Create = Global.LorroZa.Services.Security.Permissions.EntityType.CreateEntity

        ''' <summary>
        ''' The ability to add child entities to an entity.
        ''' </summary>
        AddChildren = Global.LorroZa.Services.Security.Permissions.Entity.AddChildren

        ''' <summary>
        ''' The ability to edit an entity's form data.
        ''' </summary>
        Update = Global.LorroZa.Services.Security.Permissions.Entity.EditFormData

        ''' <summary>
        ''' The ability to add files to an entity.
        ''' </summary>
        Write = Global.LorroZa.Services.Security.Permissions.Entity.AddFiles

    End Enum

End Namespace
