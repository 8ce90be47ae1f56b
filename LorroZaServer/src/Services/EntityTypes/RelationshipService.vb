' Loads entity types by integer ID, failing with NotFound when one is missing, then adds or
' removes a child link on the parent's Links collection, reports a type's parents, children and
' candidate children, or flattens the whole hierarchy into one node list. A link is added only
' after EntityType.IsValidRelationship accepts the pair, and removal is refused while the stored
' link still counts entities. The tree is walked depth-first from each root, and each node gets a
' fresh Guid plus its parent's Guid so the client can rebuild the hierarchy from the flat list.
Imports System.Diagnostics.CodeAnalysis
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Core
Imports LorroZa.Services.EntityTypes

Namespace Services.EntityTypes

  ''' <summary>
  ''' Provides methods for updating the Entity Type Relationship hierarchies.
  ''' </summary>
  <SuppressMessage("SonarLint", "S101")>
  <SuppressMessage("ReSharper", "InconsistentNaming")>
  Friend NotInheritable Class RelationshipService
    Inherits ServiceHost(Of IRelationshipService, RelationshipService)
    Implements IRelationshipService

#Region " Service Methods "

    <SessionOperation>
    Friend Function AddRelationship(parentID As Integer, childID As Integer) As ServiceResponse Implements IRelationshipService.AddRelationship
      Dim parent = LoadEntityType(parentID)
      Dim child = LoadEntityType(childID)

      ' Throw Exception on failure.
      If Not EntityType.IsValidRelationship(parent, child) Then Throw New ServiceException(EntityTypeErr.InvalidRelationship, "The relationship you are attempting to create is invalid.")

      parent.Links.Add(child)
      Return ServiceResponse.OK
    End Function

    <SessionOperation>
    Friend Function DeleteRelationship(parentID As Integer, childID As Integer) As ServiceResponse Implements IRelationshipService.DeleteRelationship
      Dim parent = LoadEntityType(parentID)
      Dim child = LoadEntityType(childID)

      ' Both types are loaded first, so an unknown ID raises NotFound before the in-use check. The
      ' check reads the stored link by the two IDs rather than through parent.Links.
      If IsRelationshipInUse(parentID, childID) Then Throw New ServiceException(EntityTypeErr.RelationshipInUse, "The relationship cannot be deleted or modified because it is in use.")
      parent.Links.Remove(child)

      Return ServiceResponse.OK
    End Function

    <SessionOperation>
    Friend Function GetRelationships(typeID As Integer) As ServiceResponse(Of EntityTypeRelationships) Implements IRelationshipService.GetRelationships
      Dim target = LoadEntityType(typeID)
      Dim result As New EntityTypeRelationships

      result.Parents = LoadParentTypes(target)
      result.Children = LoadChildTypes(target)
      ' These are explorable types that IsValidRelationship accepts with the target as parent. The
      ' same rule gates AddRelationship, so each listed type is one that call would accept.
      result.Available = LoadAvailableTypes(target)

      Return New ServiceResponse(Of EntityTypeRelationships)(result)
    End Function

    <SessionOperation>
    Friend Function GetRelationshipTree() As ServiceResponse(Of EntityTypeNodeCollection) Implements IRelationshipService.GetRelationshipTree
      Dim nodes As New EntityTypeNodeCollection
      For Each root In EntityType.ListRoot
        ' Each root starts with no parent Guid and an empty path. A type reachable through several
        ' parents is emitted once per route, each time with its own NodeID.
        AddNodes(nodes, root, Nothing, String.Empty)
      Next
      Return New ServiceResponse(Of EntityTypeNodeCollection)(nodes)
    End Function

#End Region

#Region " Private Static Methods "

    Private Shared Sub AddNodes(nodes As EntityTypeNodeCollection, parent As EntityType, parentID As Guid?, path As String)
      Dim nodeID = Guid.NewGuid
      ' Slashes inside names become dashes so "/" stays the only separator. For example, a root
      ' "A/B" with a child "C" yields the paths "/A-B" and "/A-B/C".
      path += "/" & parent.Name.Replace("/"c, "-"c)
      ' The parent is added before its children, so the list is in pre-order and every ParentID
      ' refers to a node that is already in the list.
      nodes.Add(Convert(parent, nodeID, parentID, path))
      For Each link In parent.Links
        AddNodes(nodes, link.Child, nodeID, path)
      Next
    End Sub

    ''' <summary>
    ''' The flat lists in GetRelationships call this without the optional arguments, so those nodes
    ''' carry no NodeID, ParentID or Path.
    ''' </summary>
    Private Shared Function Convert(src As EntityType, Optional nodeID As Guid? = Nothing, Optional parentID As Guid? = Nothing, Optional path As String = Nothing) As EntityTypeNodeDTO
      Dim dest As New EntityTypeNodeDTO
      dest.ID = src.Id
      dest.NodeID = nodeID
      dest.ParentID = parentID
      dest.CustomID = src.CustomId
      dest.Icon = src.Icon
      dest.Name = src.Name
      dest.Path = path
      Return dest
    End Function

    Private Shared Function IsRelationshipInUse(parentID As Integer, childID As Integer) As Boolean
      Dim link = EntityTypeLink.Load(parentID, childID)
      ' A pair with no stored link counts as not in use.
      Return (link IsNot Nothing) AndAlso (link.EntityCount > 0)
    End Function

    Private Shared Function LoadEntityType(id As Integer) As EntityType
      Dim result = EntityType.Load(id)
      If result Is Nothing Then Throw New ServiceException(EntityTypeErr.NotFound, "Entity Type not found.")
      Return result
    End Function

    Private Shared Function LoadParentTypes(target As EntityType) As EntityTypeNodeCollection
      Dim result As New EntityTypeNodeCollection
      For Each parent In target.GetParentTypes
        result.Add(Convert(parent))
      Next
      Return result
    End Function

    Private Shared Function LoadChildTypes(target As EntityType) As EntityTypeNodeCollection
      Dim result As New EntityTypeNodeCollection
      For Each link In target.Links
        result.Add(Convert(link.Child))
      Next
      Return result
    End Function

    Private Shared Function LoadAvailableTypes(target As EntityType) As EntityTypeNodeCollection
      Dim result As New EntityTypeNodeCollection
      For Each type In EntityType.ListExplorable()
        If EntityType.IsValidRelationship(target, type) Then
          result.Add(Convert(type))
        End If
      Next
      Return result
    End Function

#End Region

  End Class

End Namespace
