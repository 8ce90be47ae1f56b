Imports System
Imports System.Security.Permissions
Imports System.Collections.Generic
Imports System.ComponentModel

Namespace Security

	''' <summary>
	''' The interface to access control lists for a given entity within Ghost.
	''' </summary>
	Public Interface IACL
		Inherits IEnumerable(Of ACE)

		''' <summary>
		''' The inherited ACL for use when resolving applicable permissions
		''' or Nothing if this is a base class and can not have another
		''' parent.
		''' </summary>
		ReadOnly Property InheritedACL As IACL

		''' <summary>
		''' The kind of securable this list belongs to (entity, entity type...).
		''' </summary>
		ReadOnly Property Type As ACLType?

		''' <summary>
		''' Adds the specified user as a permission holder.
		''' </summary>
		''' <param name="identity">The user or group for the ACE to add.</param>
		''' <param name="allowed">The permissions to allow.</param>
		''' <param name="denied">The permissions to deny.</param>
		Sub Add(identity As Identity, allowed As Int32, denied As Int32)

		''' <summary>
		''' Determines whether the specified ACE exists.
		''' </summary>
		''' <param name="identity">The user or group to check.</param>
		Function Contains(identity As Identity) As Boolean

		''' <summary>
		''' Determines whether the specified ACE exists with the specified permissions.
		''' </summary>
		''' <param name="identity">The user or group to check.</param>
		''' <param name="allowed">The allowed permissions to check.</param>
		''' <param name="denied">The denied permissions to check.</param>
		Function Contains(identity As Identity, allowed As Int32, denied As Int32) As Boolean

		''' <summary>
		''' Gets the specified ACE if it is present in the list.
		''' </summary>
		''' <param name="identity">The user or group to look for.</param>
		Function GetACE(identity As Identity) As ACE

		''' <summary>
		''' Gets a collection of ACEs in the order they were inserted (or parsed in the xml).
		''' </summary>
		Function GetACEs() As IEnumerable(Of ACE)

		''' <summary>
		''' Gets the permissions for the specified user or the current thread user if the user
		''' object is Nothing, resolving permissions from both the ACL and that inherited from
		''' security tags.
		''' </summary>
		''' <param name="user">The optional user for which to resolve permissions.</param>
		Function GetPermissions(Optional user As User = Nothing) As Int32

		''' <summary>
		''' Determines if the current thread user has the specified permissions by resolving
		''' all their privileges through security tags.
		''' </summary>
		''' <param name="perms">The permissions against which to check.</param>
		''' <param name="user">Optionally contains the user to check permissions against. If no
		''' user is supplied, the permissions of the current thread is checked.</param>
		Function HasPermissions(perms As Int32, Optional user As User = Nothing) As Boolean

		''' <summary>
		''' Removes the specified identity and returns true if it was present.
		''' </summary>
		''' <param name="identity">The specified identity to look for and remove.</param>
		Function Remove(identity As Identity) As Boolean

		''' <summary>
		''' Replaces the current list with the contents of the specified ACL returned by select.
		''' </summary>
		''' <param name="acl">The acl to replace, including the inherited acl.</param>
		Sub Update(acl As ACL)

	End Interface

End Namespace
