' Declares WCF operations that add, save, delete and load entity types, get a type's name, list
' explorable or manageable types and the permissions that apply to them, query types by text, and
' answer a Boolean on entity management. Add wraps a nullable Integer in its response, while save
' and delete return a bare ServiceResponse.
Imports System.ServiceModel
Imports Sydatra.Services

Namespace EntityTypes

  ''' <summary>
  ''' Defines the entity type service contract.
  ''' </summary>
  <ServiceContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IEntityTypeService

    ''' <summary>
    ''' The parameter is written [type] in brackets because Type is a Visual Basic keyword.
    ''' </summary>
    <OperationContract()>
    Function AddEntityType([type] As EntityTypeDTO) As ServiceResponse(Of Integer?)

    <OperationContract()>
    Function DeleteEntityType(typeID As Integer) As ServiceResponse

    <OperationContract()>
    Function GetEntityTypeName(typeID As Integer) As ServiceResponse(Of String)

    <OperationContract()>
    Function LoadEntityType(typeID As Integer) As ServiceResponse(Of EntityTypeDTO)

    <OperationContract()>
    Function SaveEntityType([type] As EntityTypeDTO) As ServiceResponse

    <OperationContract()>
    Function CanManageEntities() As ServiceResponse(Of Boolean)

    <OperationContract()>
    Function ListExplorable() As ServiceResponse(Of EntityTypeCollection)

    <OperationContract()>
    Function ListManageable() As ServiceResponse(Of EntityTypeCollection)

    <OperationContract()>
    Function ListPermissions() As ServiceResponse(Of Global.LorroZa.Services.Security.PermissionCollection)

    <OperationContract()>
    Function Query(text As String) As ServiceResponse(Of EntityTypeResults)

    ''' <summary>
    ''' Specifies entity type service errors.
    ''' </summary>
    Enum [Error]
      ''' <summary>
      ''' Codes start at 0, so an unset Error value reads as InvalidCustomID. The same number means
      ''' something else in another service's enum: 6 is EntityTypeNotFound here but InvalidCategory
      ''' for document types.
      ''' </summary>
      InvalidCustomID = 0
      InvalidDescription = 1
      InvalidIcon = 2
      InvalidName = 3
      DocumentTypeNotAllowed = 4
      DocumentTypeNotFound = 5
      EntityTypeNotFound = 6
      IdentityNotFound = 7
      EntityTypeInUse = 8
    End Enum

  End Interface

End Namespace
