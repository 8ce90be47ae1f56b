' Client-side proxy and data contracts for an entity service that covers permissions, security,
' cascading, reparenting, status and tags. EntityServiceClient implements IEntityService by
' passing each call, unchanged, through the Invoke it inherits from ServiceClient(Of
' IEntityService), so callers can use it in place of the service interface. Callers build the
' request objects, which are passed straight through, and each response comes back wrapped in a
' ServiceResponse typed for that operation. The request and response classes below opt in each
' member with DataMember and share one contract namespace, so both ends agree on element names.
Imports System.ServiceModel
Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Entities
	''' <summary>
	''' Each method gives Invoke a lambda that calls the operation of the same name on the service
	''' instance the base class supplies, and returns Invoke's result as is; a new IEntityService
	''' operation needs one more method in this pattern.
	''' </summary>
	Public NotInheritable Class EntityServiceClient
		Inherits ServiceClient(Of IEntityService)
		Implements IEntityService
		Public Function GetPermissions(req As GetPermissionsRequest) As ServiceResponse(Of Security.EffectivePermissions) Implements IEntityService.GetPermissions
			' The type argument given to Invoke must match the operation's return type, here the
			' effective permissions wrapped in ServiceResponse.
			Return MyBase.Invoke(Of ServiceResponse(Of Security.EffectivePermissions))(Function(service) service.GetPermissions(req))
		End Function

		Public Function ListPermissions() As ServiceResponse(Of Security.PermissionCollection) Implements IEntityService.ListPermissions
			Return MyBase.Invoke(Of ServiceResponse(Of Security.PermissionCollection))(Function(service) service.ListPermissions())
		End Function

		Public Function GetSecurity(req As GetSecurityRequest) As ServiceResponse(Of SecurityDTO) Implements IEntityService.GetSecurity
			Return MyBase.Invoke(Of ServiceResponse(Of SecurityDTO))(Function(service) service.GetSecurity(req))
		End Function

		''' <summary>
		''' Returns the non-generic ServiceResponse, so the caller gets an outcome with no typed
		''' payload.
		''' </summary>
		Public Function SetSecurity(req As SetSecurityRequest) As ServiceResponse Implements IEntityService.SetSecurity
			Return MyBase.Invoke(Of ServiceResponse)(Function(service) service.SetSecurity(req))
		End Function

		''' <summary>
		''' CascadeSecurity, Reparent, SetStatus and UpdateTags return a TaskDTO from the Tasks
		''' namespace, not the changed entities.
		''' </summary>
		Public Function CascadeSecurity(req As CascadeRequest) As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO) Implements IEntityService.CascadeSecurity
			Return MyBase.Invoke(Of ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO))(Function(service) service.CascadeSecurity(req))
		End Function

		Public Function Reparent(req As ReparentRequest) As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO) Implements IEntityService.Reparent
			Return MyBase.Invoke(Of ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO))(Function(service) service.Reparent(req))
		End Function

		Public Function SetStatus(req As SetStatusRequest) As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO) Implements IEntityService.SetStatus
			Return MyBase.Invoke(Of ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO))(Function(service) service.SetStatus(req))
		End Function

		Public Function UpdateTags(req As UpdateTagsRequest) As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO) Implements IEntityService.UpdateTags
			Return MyBase.Invoke(Of ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO))(Function(service) service.UpdateTags(req))
		End Function
	End Class

	''' <summary>
	''' Represents a request for a listing of permissions for a specified entity.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class GetPermissionsRequest
		''' <summary>
		''' Gets or sets the unique identifier of an entity in the system.
		''' </summary>
		''' <value>The entity identifier</value>
		<DataMember()>
		Public Property EntityID As Integer

		''' <summary>
		''' Gets or sets the unique identifier of an identity in the system.
		''' </summary>
		''' <value>The identity identifier</value>
		<DataMember()>
		Public Property IdentityID As Integer?

		''' <summary>
		''' Gets or sets the access control list (ACL).
		''' </summary>
		''' <value>The access control list (ACL).</value>
		<DataMember()>
		Public Property ACL As Security.ACL_DTO

	End Class

	''' <summary>
	''' All three members are nullable, so a caller can leave any of them unset, and an unset member
	''' is sent as a nil value that is distinct from zero.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class GetSecurityRequest

		<DataMember>
		Public Property EntityID As Integer?

		<DataMember()>
		Public Property EntityTypeID As Integer?

		<DataMember()>
		Public Property ParentID As Integer?

	End Class

	''' <summary>
	''' EntityID is a plain Integer, so it is sent with the value zero when the caller never sets
	''' it.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class CascadeRequest

		<DataMember()>
		Public Property EntityID As Integer

		<DataMember()>
		Public Property [Delete] As Boolean

		<DataMember()>
		Public Property [Update] As Boolean

	End Class

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class UpdateTagsRequest

		''' <summary>
		''' The initializers give each new request empty collections, so callers can add IDs and
		''' tags at once without creating the collections first.
		''' </summary>
		<DataMember()>
		Public Property EntityIDs As New Sydatra.Services.Collections.IntegerCollection

		<DataMember()>
		Public Property TagsAdded As New Sydatra.Services.Collections.StringCollection

		<DataMember()>
		Public Property TagsRemoved As New Sydatra.Services.Collections.StringCollection

	End Class

	''' <summary>
	''' GetSecurity returns this inside ServiceResponse, pairing three Boolean flags with an ACL and
	''' a permission collection.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class SecurityDTO

		<DataMember()>
		Public Property IsViewable As Boolean

		<DataMember()>
		Public Property IsEditable As Boolean

		<DataMember()>
		Public Property IsCascadeAllowed As Boolean

		<DataMember()>
		Public Property ACL As Security.ACL_DTO

		<DataMember()>
		Public Property Permissions As Security.PermissionCollection

	End Class

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class SetSecurityRequest

		<DataMember()>
		Public Property IsCreate As Boolean

		<DataMember()>
		Public Property EntityID As Integer

		<DataMember()>
		Public Property ACL As Security.ACL_DTO

	End Class

	<System.Runtime.Serialization.DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class ReparentRequest
		''' <summary>
		''' EntityIDs uses the same initializer pattern as UpdateTagsRequest and starts empty, while
		''' ParentID is nullable and may be left as Nothing.
		''' </summary>
		<DataMember()>
		Public Property EntityIDs As New Sydatra.Services.Collections.IntegerCollection
		<DataMember()>
		Public Property ParentID As Integer?
	End Class

	<System.Runtime.Serialization.DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class SetStatusRequest
		''' <summary>
		''' Unlike the other ID lists, EntityIds is a List(Of Integer) with no initializer, so it
		''' stays Nothing until the caller assigns a list.
		''' </summary>
		<DataMember()>
		Public Property EntityIds As List(Of Integer)
		<DataMember()>
		Public Property Active As Boolean
	End Class
End Namespace
