' Registers two-way conversions between service-layer security and explorer objects and their web
' hub UI counterparts by overriding Configure. Every CreateMap call ends with ReverseMap, so each
' pair is also registered in the opposite direction.
Imports LorroZa.Services.Security
Imports LorroZa.Web.Shared.Modules.Security
Imports LorroZa.Services.Explorer
Imports LorroZa.Web.Hub.Explorer

Public Class MappingRegistrar
    Inherits Sydatra.Client.Mapping

    Protected Overrides Sub Configure()
        ' InheritedAces and SecurableID are excluded from the forward map, so they are not filled
        ' from ACL_DTO.
        MyBase.CreateMap(Of ACL_DTO, AclUIO)().ForMember( Function(d) d.InheritedAces, Sub(o) o.Ignore()).ForMember(Function(d) d.SecurableID, Sub(o) o.Ignore()).ReverseMap()
        ' Members with different names are paired explicitly, such as IdentityID to ID and Denied
        ' to Deny.
        MyBase.CreateMap(Of ACE_DTO, AceUIO)().ForMember( Function(d) d.ID, Sub(o) o.MapFrom(Function(s) s.IdentityID)).ForMember( Function(d) d.Name, Sub(o) o.MapFrom(Function(s) s.IdentityName)).ForMember( Function(d) d.Allow, Sub(o) o.MapFrom(Function(s) s.Allowed)).ForMember( Function(d) d.Deny, Sub(o) o.MapFrom(Function(s) s.Denied)).ReverseMap()
        MyBase.CreateMap(Of Services.Security.InheritedPermissions, PrivilegeUIO)().ForMember( Function(d) d.Allow, Sub(o) o.MapFrom(Function(s) s.Allowed)).ForMember( Function(d) d.Deny, Sub(o) o.MapFrom(Function(s) s.Denied)).ReverseMap()
        ' Pairs from here on declare no member rules and rely on the mapper's default matching.
        MyBase.CreateMap(Of Services.Security.PermissionDTO, PermissionUIO)().ReverseMap()
        MyBase.CreateMap(Of Services.Security.ACL_Type, AclType)().ReverseMap()

        ' Node, tab, content and error types each get their own entry alongside the explorer
        ' itself.
        MyBase.CreateMap(Of ExplorerDTO, ExplorerUIO)().ReverseMap()
        MyBase.CreateMap(Of ExplorerNodeDTO, ExplorerNodeUIO)().ReverseMap()
        MyBase.CreateMap(Of ExplorerTabDTO, ExplorerTabUIO)().ReverseMap()
        MyBase.CreateMap(Of ExplorerContentDTO, ExplorerContentUIO)().ReverseMap()
        MyBase.CreateMap(Of ContentErrorDTO, ContentErrorUIO)().ReverseMap()
    End Sub
End class
