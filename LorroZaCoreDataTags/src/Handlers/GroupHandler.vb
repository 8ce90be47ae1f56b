' Resolves a "group" data tag to text about a named group. The path value must hold a group name,
' which is loaded and checked before any key is read. With no further key the group's display name
' is returned; otherwise the next key picks one property, a formatted sync date, or a joined list
' built from the group's members. Any other key ends in the exception from UnknownKey.
Imports LorroZa.Core.Security

Namespace Handlers

  Friend NotInheritable Class GroupHandler
    Inherits DataTagHandler (Of GroupHandler)

    Protected Overrides ReadOnly Property Keys As IEnumerable(Of String)
      Get
        Return New String() {"group"}
      End Get
    End Property

    Public Overrides Function GetData(path As DataTagPath) As Object
      Dim grp As [Group] = Nothing

      ' A blank value is an error here, whereas UserHandler falls back to the current user.
      If String.IsNullOrWhiteSpace(path.Value) Then
        Throw New DataTagException(DataTagError.MissingObjectID, path.URL, "Group ID must be specified!")
      Else
        grp = [Group].LoadByName(path.Value)
        If grp Is Nothing Then
          Throw New DataTagException(DataTagError.ObjectNotFound, path.URL, "Group '{0}' not found.", path.Value)
        End If
      End If

      If Not path.HasNext() Then Return grp.DisplayName
      Select Case path.GetNextKey()
        Case "id" : Return grp.Id

        Case "name", "account" : Return grp.Name
        Case "description", "desc" : Return grp.Description

        Case "last.sync", "sync" : Return DataTagHandler.FormatDate(path, grp.LastSync)

        ' Both member helpers walk the group's users in enumeration order and keep only active
        ' members.
        Case "names" : Return GetMemberNames(grp)
        Case "email", "mail" : Return GetMemberEmail(grp)

        Case Else : Throw UnknownKey(path)
      End Select
    End Function

    Private Function GetMemberEmail(grp As [Group]) As String
      Dim list As List(Of String) = New List(Of String)

      For Each member As User In grp
        ' Active members with a blank email are skipped as well; with three members where one is
        ' inactive and one has no email, a single address is returned.
        If member.IsActive AndAlso Not String.IsNullOrWhiteSpace(member.Email) Then list.Add(member.Email)
      Next

      ' An empty group, or one with no qualifying members, gives an empty string rather than
      ' Nothing.
      Return String.Join(", ", list)
    End Function

    Private Function GetMemberNames(grp As [Group]) As String
      Dim list As List(Of String) = New List(Of String)

      For Each member As User In grp
        If member.IsActive Then list.Add(member.DisplayName)
      Next

      Return String.Join(", ", list)
    End Function

  End Class

End Namespace
