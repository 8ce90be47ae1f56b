Imports System.Net
Imports System.Web.Mvc
Imports LorroZa.Client.Shared.Web.Filters
Imports LorroZa.Core
Imports Sydatra.Core.Internals

''' <summary>
''' Admin endpoints that read and change reference links between entity types, and that set the root
''' flag. The filter attributes on the class apply to every action below.
''' </summary>
<IgnoreLicenseCheck, AuthorizeAdministrator>
Public Class EntityTypeRelationshipController
	Inherits HubAreaController

#Region "Actions"

	''' <summary>
	''' Replaces any link between the two types, in either direction. The integer type maps onto
	''' ReferenceType: 0 only clears, 1 makes source reference target, and 2 makes target reference
	''' source. Example: with type=2, source 5 and target 9, the links 5→9 and 9→5 are removed, then
	''' 5 is added to type 9's Links.
	''' </summary>
	<HttpPost>
	Function SetRelationship(ByVal sourceTypeId As Integer,
							 ByVal targetTypeId As Integer,
							 ByVal type As Integer) As ActionResult

		Dim sourceType As EntityType = Nothing
		Dim targetType As EntityType = Nothing
		sourceType = EntityType.Load(sourceTypeId)
		targetType = EntityType.Load(targetTypeId)

		' Deleting first means a change of direction, such as References to ReferencedBy, does not
		' leave the old link beside the new one.
		DeleteRelationship(sourceType, targetType)
		If Not type = ReferenceType.NoReference Then
			CreateRelationship(sourceType, targetType, CType(type, ReferenceType))
		End If

		Return New HttpStatusCodeResult(HttpStatusCode.OK)

	End Function

	''' <summary>
	''' Returns three lists for one type: the types it links to, the types that link to it, and the
	''' explorable types that IsValidRelationship accepts as its children. GET is allowed here
	''' because the action only reads.
	''' </summary>
	Function RelationshipGraph(ByVal entityTypeId As Integer) As ActionResult

		Dim et = EntityType.Load(entityTypeId)
		Return Json(New With {.referenced = Me.GetReferenced(et),
							  .referencedBy = Me.GetReferencedBy(et),
							  .unreferenced = Me.GetUnreferenced(et)}, JsonRequestBehavior.AllowGet)

	End Function

	''' <summary>
	''' Builds a nested tree that starts at each root type and follows Links through
	''' LoadRelationships. A type reachable from several roots appears under each of them.
	''' </summary>
	Function RelationshipMap() As ActionResult

		Dim treeList As New List(Of Object)
		Dim parent As EntityTypeRelationshipModel = Nothing
		For Each item In EntityType.ListRoot
			parent = New EntityTypeRelationshipModel(item.Id, item.Name)
			treeList.Add(parent)
			LoadRelationships(parent)
		Next

		Return Json(treeList, JsonRequestBehavior.AllowGet)

	End Function

	''' <summary>
	''' Sets the IsRoot flag through the property setter only. Nothing else is called here to
	''' persist it.
	''' </summary>
	<HttpPost>
	Function SetRoot(ByVal entityTypeId As Integer,
					 ByVal isRoot As Boolean) As ActionResult
		EntityType.Load(entityTypeId).IsRoot = isRoot
		Return New HttpStatusCodeResult(HttpStatusCode.OK)
	End Function

#End Region

#Region "Models"

	''' <summary>
	''' Tree node for RelationshipMap. relationships is initialised to an empty list, so a type with
	''' no links serialises with an empty array of children.
	''' </summary>
	Public Class EntityTypeRelationshipModel
		Public Sub New(ByVal id As Integer, ByVal name As String)
			Me.id = id
			Me.name = name
		End Sub

		Public Property id As Integer
		Public Property name As String
		Public Property relationships As New List(Of EntityTypeRelationshipModel)
	End Class

	''' <summary>
	''' Flat id/name pair for the three lists in RelationshipGraph, with no child collection.
	''' </summary>
	Public Class EntityTypeRelationhipModel
		Public Sub New(ByVal id As Integer, ByVal name As String)
			Me.id = id
			Me.name = name
		End Sub

		Public Property id As Integer
		Public Property name As String
	End Class

	''' <summary>
	''' The members take the default values 0, 1 and 2, which are the integers posted to
	''' SetRelationship.
	''' </summary>
	Enum ReferenceType

		NoReference
		References
		ReferencedBy

	End Enum

#End Region

#Region "Methods"

	''' <summary>
	''' Maps each link the type owns to that link's child type, giving the types this one
	''' references.
	''' </summary>
	Private Function GetReferenced(ByVal type As EntityType) As List(Of EntityTypeRelationhipModel)

		Dim result As New List(Of EntityTypeRelationhipModel)
		For Each item In type.Links
			result.Add(New EntityTypeRelationhipModel(item.ChildType.Id, item.ChildType.Name))
		Next
		Return result

	End Function

	''' <summary>
	''' GetParentTypes supplies the types whose links point at this one.
	''' </summary>
	Private Function GetReferencedBy(ByVal type As EntityType) As List(Of EntityTypeRelationhipModel)

		Dim result As New List(Of EntityTypeRelationhipModel)
		For Each item In type.GetParentTypes
			result.Add(New EntityTypeRelationhipModel(item.Id, item.Name))
		Next
		Return result

	End Function

	''' <summary>
	''' Returns candidate children: each explorable type for which IsValidRelationship(type, item)
	''' holds, kept in ListExplorable order.
	''' </summary>
	Private Function GetUnreferenced(ByVal type As EntityType) As List(Of EntityTypeRelationhipModel)

		Dim result As New List(Of EntityTypeRelationhipModel)
		For Each item In EntityType.ListExplorable
			If Me.IsRelationshipValid(type, item) Then
				result.Add(New EntityTypeRelationhipModel(item.Id, item.Name))
			End If
		Next
		Return result

	End Function

	Private Function IsRelationshipValid(ByVal parentType As EntityType, ByVal childType As EntityType) As Boolean
		Return EntityType.IsValidRelationship(parentType, childType)
	End Function

	''' <summary>
	''' A link counts as in use only when it exists and has at least one entity. A Load result of
	''' Nothing means not in use.
	''' </summary>
	Private Function IsRelationshipInUse(ByVal sourceType As EntityType, ByVal targetType As EntityType) As Boolean

		Dim rel As EntityTypeLink = Nothing
		rel = EntityTypeLink.Load(sourceType.Id, targetType.Id)
		Return rel IsNot Nothing AndAlso rel.EntityCount > 0

	End Function

	''' <summary>
	''' Both directions are checked and removed because SetRelationship may be replacing a link in
	''' either direction.
	''' </summary>
	Private Sub DeleteRelationship(ByVal sourceType As EntityType, ByVal targetType As EntityType)

		' If either direction has entities, the rule violation is raised with this message and the
		' method returns without touching either Links collection.
		If IsRelationshipInUse(sourceType, targetType) OrElse IsRelationshipInUse(targetType, sourceType) Then
			LorroZa.Web.RuleViolationManager.Throw(
				"The relationship cannot be deleted or modified because it is in use.")
			Return
		End If

		sourceType.Links.Remove(targetType)
		targetType.Links.Remove(sourceType)

	End Sub

	''' <summary>
	''' References checks IsValidRelationship(source, target) and adds target to source's Links.
	''' ReferencedBy checks with the arguments swapped and adds source to target's Links.
	''' NoReference adds nothing.
	''' </summary>
	Private Sub CreateRelationship(ByVal sourceType As EntityType, ByVal targetType As EntityType, ByVal type As ReferenceType)

		If type = ReferenceType.References Then
			If Not IsRelationshipValid(sourceType, targetType) Then
				LorroZa.Web.RuleViolationManager.Throw(
					"The relationship you are attempting to create is invalid.")
			End If
			sourceType.Links.Add(targetType)
		ElseIf type = ReferenceType.ReferencedBy Then
			If Not IsRelationshipValid(targetType, sourceType) Then
				LorroZa.Web.RuleViolationManager.Throw(
					"The relationship you are attempting to create is invalid.")
			End If
			targetType.Links.Add(sourceType)
		End If

	End Sub

	''' <summary>
	''' Depth-first walk: each child node is attached to its parent before its own children are
	''' loaded. The EntityType is reloaded by id at each level.
	''' </summary>
	Private Sub LoadRelationships(ByVal parent As EntityTypeRelationshipModel)

		Dim t As EntityType = EntityType.Load(parent.id)
		Dim child As EntityTypeRelationshipModel = Nothing
		For Each itm In t.Links
			child = New EntityTypeRelationshipModel(itm.ChildType.Id, itm.ChildType.Name)
			parent.relationships.Add(child)
			LoadRelationships(child)
		Next

	End Sub

#End Region

End Class
