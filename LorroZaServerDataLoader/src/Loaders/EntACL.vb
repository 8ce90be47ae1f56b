Imports LorroZa.Core.Security
Imports LorroZa.Services.Security

Namespace Loaders

    ''' <summary>
    ''' One ACL column of an entity sheet: the user or group that its header names, with the allow
    ''' and deny masks that the header's letters give.
    ''' </summary>
    Friend NotInheritable Class EntACL

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property IsGroup As Boolean
        Friend ReadOnly Property Allow As Integer
        Friend ReadOnly Property Deny As Integer

        Friend Sub New(name As String, isGroup As Boolean, allow As Integer, deny As Integer)
            Me.Name = name
            Me.IsGroup = isGroup
            Me.Allow = allow
            Me.Deny = deny
        End Sub

        Friend Function GetIdentity(cache As DataCache) As Identity
            If IsGroup Then Return cache.GetGroup(Name)
            Return cache.GetUser(Name)
        End Function

        ''' <summary>
        ''' Each letter adds its basic permission: r(ead), w(rite), d(elete), m(anage),
        ''' a(dministrate). An unknown letter is reported on the header and the others still count.
        ''' </summary>
        Friend Shared Function ToPermissions(loader As DataLoader, col As Integer, str As String) As Integer
            Dim p = Permissions.Basic.Entity.None
            For Each ch In str
                Select Case ch
                    Case "r"c : p = p Or Permissions.Basic.Entity.Read
                    Case "w"c : p = p Or Permissions.Basic.Entity.Write
                    Case "d"c : p = p Or Permissions.Basic.Entity.Delete
                    Case "m"c : p = p Or Permissions.Basic.Entity.Manage
                    Case "a"c : p = p Or Permissions.Basic.Entity.Administrate
                    Case Else : loader.AddError(0, col, "Invalid permission code: {0}", ch)
                End Select
            Next
            Return p
        End Function

    End Class

End Namespace
