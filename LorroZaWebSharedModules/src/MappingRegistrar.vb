' Registers the conversions between service-side objects (DTOs, responses, enums) and the UI-side
' objects used by the modules, for security, document and entity types, processes, framework,
' personalization, themes, rules, forms, files and identities. All registration happens inside one
' overridden Configure, so the base class decides when the maps come into being. Most pairs are
' registered with ReverseMap, so they convert in both directions. Where member names differ
' between the two sides, ForMember with MapFrom names the source member explicitly. The file also
' declares the AclType enum with fixed numeric values.
Imports LorroZa.Services.Entities.Extensions

Public Class MappingRegistrar
    Inherits Sydatra.Client.Mapping

    ''' <summary>
    ''' Each CreateMap call pairs a source type with a destination type; calls in the rules block
    ''' below have no ReverseMap, so they convert only from the service side to the UI side.
    ''' </summary>
    Protected Overrides Sub Configure()
        CreateMap(Of Services.Entities.SecurityDTO, Modules.Security.SecurityUIO).ReverseMap()

        ' InheritedAces and SecurableID are ignored, so this map leaves them unset on AclUIO;
        ' whatever code consumes the result has to fill them itself.
        CreateMap(Of Services.Security.ACL_DTO, Modules.Security.AclUIO) _
                                    .ForMember(Function(d As Security.AclUIO) d.InheritedAces, Sub(o) o.Ignore()) _
                                    .ForMember(Function(d) d.SecurableID, Sub(o) o.Ignore()) _
                                    .ReverseMap()

        ' IdentityID, IdentityName, Allowed and Denied on ACE_DTO correspond to ID, Name, Allow
        ' and Deny on AceUIO, for example ACE_DTO.Allowed flows into AceUIO.Allow.
        CreateMap(Of Services.Security.ACE_DTO, Modules.Security.AceUIO) _
                       .ForMember(Function(d As Security.AceUIO) d.ID, Sub(o) o.MapFrom(Function(s) s.IdentityID)) _
                       .ForMember(Function(d As Security.AceUIO) d.Name, Sub(o) o.MapFrom(Function(s) s.IdentityName)) _
                       .ForMember(Function(d As Security.AceUIO) d.Allow, Sub(o) o.MapFrom(Function(s) s.Allowed)) _
                       .ForMember(Function(d As Security.AceUIO) d.Deny, Sub(o) o.MapFrom(Function(s) s.Denied)) _
                               .ReverseMap()

        ' Repeats the ACE pairing with UI as the source, spelling out the same four member links
        ' from the other side.
        CreateMap(Of Security.AceUIO, Services.Security.ACE_DTO) _
                       .ForMember(Function(d As Services.Security.ACE_DTO) d.IdentityID, Sub(o) o.MapFrom(Function(s) s.ID)) _
                       .ForMember(Function(d As Services.Security.ACE_DTO) d.IdentityName, Sub(o) o.MapFrom(Function(s) s.Name)) _
                       .ForMember(Function(d As Services.Security.ACE_DTO) d.Allowed, Sub(o) o.MapFrom(Function(s) s.Allow)) _
                       .ForMember(Function(d As Services.Security.ACE_DTO) d.Denied, Sub(o) o.MapFrom(Function(s) s.Deny)) _
                               .ReverseMap()

        ' InheritedPermissions exposes Allowed and Denied while PrivilegeUIO uses Allow and Deny;
        ' this map and the one below link them in each direction.
        CreateMap(Of Services.Security.InheritedPermissions, Modules.Security.PrivilegeUIO) _
                       .ForMember(Function(d As Security.PrivilegeUIO) d.Allow, Sub(o) o.MapFrom(Function(s) s.Allowed)) _
                       .ForMember(Function(d As Security.PrivilegeUIO) d.Deny, Sub(o) o.MapFrom(Function(s) s.Denied)) _
                               .ReverseMap()

        CreateMap(Of Modules.Security.PrivilegeUIO, Services.Security.InheritedPermissions) _
                       .ForMember(Function(d As Services.Security.InheritedPermissions) d.Allowed, Sub(o) o.MapFrom(Function(s) s.Allow)) _
                       .ForMember(Function(d As Services.Security.InheritedPermissions) d.Denied, Sub(o) o.MapFrom(Function(s) s.Deny)) _
                               .ReverseMap()

        CreateMap(Of Services.Security.PermissionDTO, Modules.Security.PermissionUIO).ReverseMap()
        CreateMap(Of Modules.Security.PermissionUIO, Services.Security.PermissionDTO).ReverseMap()

        ' The enum pair is registered in both orders, like the permission pair above it.
        CreateMap(Of Services.Security.ACL_Type, Modules.Security.AclType).ReverseMap()
        CreateMap(Of Modules.Security.AclType, Services.Security.ACL_Type).ReverseMap()

        CreateMap(Of Services.DocumentTypes.DocumentTypeDTO, Modules.DocumentTypes.DocumentTypeUIO).ReverseMap()

        CreateMap(Of Services.DocumentTypes.EntityTypeDTO, Modules.EntityTypes.EntityTypeUIO).ReverseMap()

        CreateMap(Of Services.Processes.ProcessDTO, Modules.Process.ProcessUIO).ReverseMap()
        CreateMap(Of Services.Processes.ProcessStatusDTO, Modules.Process.ProcessStatusUIO).ReverseMap()
        CreateMap(Of Services.Processes.ProcessNodeDTO, Modules.Process.ProcessNodeUIO).ReverseMap()
        ' ProcessTreeNodeUIO is the destination of two sources, ProcessNodeDTO here and
        ' ProcessTreeNodeDTO on the next line, so either kind of node can fill a tree node.
        CreateMap(Of Services.Processes.ProcessNodeDTO, Modules.Process.ProcessTreeNodeUIO).ReverseMap()
        CreateMap(Of Services.Processes.ProcessTreeNodeDTO, Modules.Process.ProcessTreeNodeUIO).ReverseMap()

        CreateMap(Of Services.Framework.FrameworkDTO, Modules.Framework.FrameworkUIO).ReverseMap()
        CreateMap(Of Services.Framework.ItemDTO, Modules.Framework.ItemUIO).ReverseMap()
        CreateMap(Of Services.Framework.LoginThemeDTO, Modules.Framework.LoginThemeUIO).ReverseMap()
        CreateMap(Of Services.Framework.ViewDTO, Modules.Views.ViewUIO).ReverseMap()
        CreateMap(Of Services.Framework.CurrentUserDTO, Modules.Framework.CurrentUserUIO).ReverseMap()
        ' EntityTypeUIO also has a second source, EntityTypeDTO from Framework, next to the
        ' DocumentTypes one registered earlier.
        CreateMap(Of Services.Framework.EntityTypeDTO, Modules.EntityTypes.EntityTypeUIO).ReverseMap()

        CreateMap(Of Services.Personalization.PreferencesDTO, Modules.Personalization.PreferencesUIO).ReverseMap()
        CreateMap(Of Services.Personalization.XmlFormatSettingsDTO, Modules.Personalization.XmlFormatSettingsUIO).ReverseMap()

        CreateMap(Of Services.Themes.ThemeDTO, Modules.Themes.ThemeUIO).ReverseMap()

        CreateMap(Of Services.Rules.RedirectDTO, Modules.Rules.RedirectUIO).ReverseMap()
        CreateMap(Of Services.Rules.PromptDTO, Modules.Rules.PromptUIO)
        CreateMap(Of Services.Rules.PromptContextDTO, Modules.Rules.PromptContextUIO)
        CreateMap(Of Services.Rules.PromptOptionDTO, Modules.Rules.PromptOptionUIO)
        CreateMap(Of Services.Rules.PromptScriptDTO, Modules.Rules.PromptScriptUIO)
        CreateMap(Of Services.Rules.ScriptResponse, Modules.Rules.ScriptResponseUIO)
        CreateMap(Of Services.Rules.EntityChange, Modules.Rules.EntityChangeUIO)
        CreateMap(Of Services.Canvas.Forms.EntityResponse, Modules.Rules.EntityResponseUIO)
        CreateMap(Of Services.Canvas.Forms.FileResponse, Modules.Rules.FileResponseUIO)
        CreateMap(Of Services.Canvas.Forms.ListDataResponse, Modules.Rules.ListDataResponseUIO)
        CreateMap(Of Services.Canvas.Forms.SubmitResponse, Modules.Rules.SubmitResponseUIO)
        CreateMap(Of Services.Canvas.Forms.ValidateResponse, Modules.Rules.ValidateResponseUIO)

        ' The same FormInfoDTO feeds two dialog types, EntityDialogUIO and
        ' FilePropertiesDialogUIO.
        CreateMap(Of Services.Canvas.Forms.FormInfoDTO, Modules.Entities.EntityDialogUIO).ReverseMap()
        CreateMap(Of Services.Canvas.Forms.FormInfoDTO, Modules.Files.FilePropertiesDialogUIO).ReverseMap()

        CreateMap(Of Services.Files.FileInfoDTO, Modules.Files.FileInfoUIO).ReverseMap()

        CreateMap(Of Services.Themes.BrandingColorDTO, Modules.Themes.BrandingColorUIO).ReverseMap()

        ' Source and destination are both BrandingUIO, so this map copies one branding instance
        ' onto another of the same type.
        CreateMap(Of Modules.Themes.BrandingUIO, Modules.Themes.BrandingUIO).ReverseMap()

        CreateMap(Of Services.Security.IdentityResults, Modules.Security.IdentityResultsUIO).ReverseMap()
        ' Only IdentityName is linked explicitly, taking its value from AccountName; ReverseMap
        ' lets it convert back as well.
        CreateMap(Of Services.Security.IdentityResultDTO, Modules.Security.IdentityResultUIO) _
            .ForMember(Function(d As Modules.Security.IdentityResultUIO) d.IdentityName, Sub(o) o.MapFrom(Function(s) s.AccountName)) _
            .ReverseMap()
    End Sub

End Class


Namespace Security
''' <summary>
''' Every member has an explicit value, so each keeps a fixed number no matter how the members are
''' ordered; no member has the value 2, which comes between EntityType and Security.
''' </summary>
Public Enum AclType
    Entity = 0
    EntityType = 1
    Security = 3
End Enum
End Namespace
