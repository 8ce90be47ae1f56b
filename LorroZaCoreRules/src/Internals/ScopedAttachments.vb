' Keeps named MailAttachments per rule scope in an AttachmentsMap held in each scope's object
' store. Define writes only to the node's own scope, creating the map on first use and rejecting
' an id already defined there. GetAttachments and IsDefined search every scope GetScopes yields,
' and the first match wins. Undefine, GetDefined and HasDefined look only at the node's own scope.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Notifications

Namespace Internals

  Friend NotInheritable Class ScopedAttachments
    Inherits ScopeSelector

    Friend Sub New(ctx As Context)
      MyBase.New(ctx)
    End Sub

    Friend Overloads Sub Define(node As TreeNode, id As String, obj As MailAttachments)
      Dim scope As Scope
      Dim map As AttachmentsMap

      scope = Me.GetScope(node)
      map = Me.GetMap(scope)
      If map Is Nothing Then
        map = New AttachmentsMap
        ' The new map is registered in the scope before the entry is added, so later calls for
        ' this scope find it.
        scope.Objects.SetObject(map)
      ElseIf map.IsDefined(id) Then
        Throw New RuleException(node, "Attachments '{0}' already defined.", id)
      End If

      map.Define(id, obj)

    End Sub

    Friend Function GetAttachments(node As TreeNode, id As String) As MailAttachments
      For Each scope In Me.GetScopes(node)
        Dim map = Me.GetMap(scope)
        If map IsNot Nothing Then
          Dim act As MailAttachments = Nothing
          If map.GetObject(id, act) Then Return act
        End If
      Next

      ' Reached when no scope in the chain has the id. Lookup never returns Nothing.
      Throw New RuleException(node, "Attachments '{0}' not defined.", id)

    End Function

    Friend Function IsDefined(node As TreeNode, id As String) As Boolean
      For Each scope In Me.GetScopes(node)
        Dim map = Me.GetMap(scope)
        If map IsNot Nothing AndAlso map.IsDefined(id) Then Return True
      Next

      Return False

    End Function

    Friend Overloads Sub Undefine(node As TreeNode, id As String)
      Dim scope = Me.GetScope(node)
      Dim map = Me.GetMap(scope)
      ' Removing from a scope with no map is silently ignored.
      If map IsNot Nothing Then map.Undefine(id)
    End Sub

    Friend Function GetDefined(node As TreeNode) As String
      Dim scope = Me.GetScope(node)
      Dim map = Me.GetMap(scope)
      If map Is Nothing Then Return Nothing
      Return map.GetDefined
    End Function

    Friend Overloads Function HasDefined(node As TreeNode) As Boolean
      Dim scope = Me.GetScope(node)
      Dim map = Me.GetMap(scope)
      If map Is Nothing Then Return False
      Return map.HasDefined
    End Function

    Private Function GetMap(scope As Scope) As AttachmentsMap
      Return scope.Objects.GetObject(Of AttachmentsMap)()
    End Function

  End Class

End Namespace
