' Holds one access entry (a user or group name with allow and deny masks). It also turns a letter
' code such as "rw" into a permission mask, and resolves the name through the shared DataCache.
Imports LorroZa.Core.Security
Imports LorroZa.Services

Namespace Services.DataLoader
    Friend NotInheritable Class EntACL
        Friend Property Name As String
        Friend Property IsGroup As Boolean
        Friend Property Allow As Integer
        Friend Property Deny As Integer

        Friend Sub New(name_ As String, isGroup_ As Boolean, allow_ As Integer, deny_ As Integer)
            Me.Name = name_
            Me.IsGroup = isGroup_
            Me.Allow = allow_
            Me.Deny = deny_
        End Sub

        ''' <summary>
        ''' Resolves the name through the group or user lookup of the cache, depending on IsGroup.
        ''' </summary>
        Friend Function GetIdentity(cache As DataCache) As Identity
            If Me.IsGroup Then
                Return cache.GetGroup(Me.Name)
            End If
            Return cache.GetUser(Me.Name)
        End Function

        ''' <summary>
        ''' Letters are ORed together and matched case-sensitively, so "rw" gives 1 Or 14 = 15.
        ''' Repeated letters change nothing, and an empty string gives 0. Any other character,
        ''' including an uppercase letter, logs an error against row 0 of column col and is skipped.
        ''' </summary>
        Friend Shared Function ToPermissions(loader As DataLoaderBase, col As Integer, str As String) As Integer
            Dim p As Integer = 0
            For Each ch As Char In str
                Select Case ch
                    Case "r"c
                        p = p Or 1
                    Case "w"c
                        p = p Or 14
                    Case "d"c
                        p = p Or 112
                    Case "m"c
                        p = p Or 512
                    Case "a"c
                        p = p Or 28672
                    Case Else
                        loader.AddError(0, col, "Invalid permission code: {0}", ch)
                End Select
            Next
            Return p
        End Function

    End Class
End Namespace
