' Permission is an immutable name, value and basic-flag triple. A shared registry maps each ACL
' type to its list of permissions. Register fills or replaces a type's list, and the Get methods
' read it.
Imports System.Collections.Generic

Namespace Security

  Public NotInheritable Class Permission

#Region " Private Class Members "

    ''' <summary>
    ''' The dictionary has no locking. Every lookup throws KeyNotFoundException for a type that was
    ''' never registered.
    ''' </summary>
    Private Shared ReadOnly Map As New Dictionary(Of ACLType, List(Of Permission))

#End Region

#Region " Public Properties "

    Private _Name As String

    Public ReadOnly Property Name() As String
      Get
        Return _Name
      End Get
    End Property

    Private _Value As Integer

    Public ReadOnly Property Value() As Integer
      Get
        Return _Value
      End Get
    End Property

    Private _IsBasic As Boolean

    Public ReadOnly Property IsBasic() As Boolean
      Get
        Return _IsBasic
      End Get
    End Property

#End Region

#Region " Constructors "

    Public Sub New(ByVal name As String, ByVal value As Integer, Optional ByVal isBasic As Boolean = False)
      _Name = name
      _Value = value
      _IsBasic = isBasic
    End Sub

#End Region

#Region " Public Shared Methods "

    Public Overloads Shared Function GetBasicPermissions(ByVal type As ACLType) As IEnumerable(Of Permission)
      ' The filter runs lazily, each time the result is enumerated.
      Return GetPermissions(type).Where(Function(p) p.IsBasic)
    End Function

    Public Overloads Shared Function GetExpandedPermissions(ByVal type As ACLType) As IEnumerable(Of Permission)
      Return GetPermissions(type).Where(Function(p) Not p.IsBasic)
    End Function

    Public Overloads Shared Function GetPermissions(ByVal type As ACLType) As IEnumerable(Of Permission)
      ' Callers get a read-only wrapper over the registered list, so they cannot add to or remove
      ' from it.
      Return Map.Item(type).AsReadOnly()
    End Function

    Public Overloads Shared Function GetPermission(ByVal type As ACLType, ByVal value As Integer) As Permission
      ' Returns the first match in registration order, or Nothing when no permission has the
      ' value.
      Return Map.Item(type).Where(Function(perm) perm.Value = value).FirstOrDefault()
    End Function

    Public Shared Sub Register(ByVal type As ACLType, ByVal perms As IEnumerable(Of Permission))
      ' The sequence is copied, so later changes to the caller's collection do not reach the
      ' registry. A second call for the same type replaces the earlier list.
      Map(type) = New List(Of Permission)(perms)
    End Sub

#End Region

  End Class

End Namespace
