' Declares WCF operations that add or delete a relationship between a parent and child entity
' type, and that read either one type's relationships or the whole tree of entity type nodes. Add
' and delete take the two type IDs in parent, child order.
Imports System.ServiceModel
Imports Sydatra.Services

Namespace EntityTypes

  ''' <summary>
  ''' Defines the entity type relationship service contract.
  ''' </summary>
  <ServiceContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IRelationshipService

    <OperationContract()>
    Function AddRelationship(parentID As Integer, childID As Integer) As ServiceResponse

    <OperationContract()>
    Function DeleteRelationship(parentID As Integer, childID As Integer) As ServiceResponse

    <OperationContract()>
    Function GetRelationships(typeID As Integer) As ServiceResponse(Of EntityTypeRelationships)

    <OperationContract()>
    Function GetRelationshipTree() As ServiceResponse(Of EntityTypeNodeCollection)

    ''' <summary>
    ''' Specifies relationship service errors.
    ''' </summary>
    Enum [Error]
      ''' <summary>
      ''' Numbering starts at 0, so a default Error value matches EntityTypeNotFound.
      ''' </summary>
      EntityTypeNotFound = 0
      InvalidRelationship = 1
      RelationshipInUse = 2
    End Enum

  End Interface

End Namespace
