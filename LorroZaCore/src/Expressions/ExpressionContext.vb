' Holds what an expression evaluation needs: the entity, a tag set, the current user and that
' user's group ids. Each of these is fetched lazily on first read and kept for the life of the
' context. Functions starts as True, and only the tag-only constructor can change it; its optional
' argument defaults to False.
Imports LorroZa.Core.Security
Imports LorroZa.Core.Tags

Namespace Expressions

    Public NotInheritable Class ExpressionContext

        Private ReadOnly Property Entity As EntityBase

        Friend ReadOnly Property Functions As Boolean = True

        Friend Property Tags As TagSet
            Get
                ' A TagSet given to a constructor is used as is; otherwise one is built from the
                ' entity's tags on the first read.
                If _tags Is Nothing Then
                    _tags = New TagSet(Entity.Tags)
                End If
                Return _tags
            End Get
            Private Set(value As TagSet)
                _tags = value
            End Set
        End Property

        Friend ReadOnly Property User As Security.User
            Get
                If _user Is Nothing Then
                    _user = Security.User.GetCurrentUser()
                End If
                Return _user
            End Get
        End Property

        Friend ReadOnly Property GroupIDs As HashSet(Of Integer)
            Get
                ' Reading GroupIDs goes through User, so it also loads the current user if that
                ' hasn't happened yet.
                If _groupIDs Is Nothing Then
                    _groupIDs = User.GetGroupIDs()
                End If
                Return _groupIDs
            End Get
        End Property

        Public Sub New(entity As EntityBase)
            Me.Entity = entity
        End Sub

        Public Sub New(entity As EntityBase, tags As TagSet)
            Me.Entity = entity
            Me.Tags = tags
        End Sub

        Public Sub New(tags As TagSet, Optional functions As Boolean = False)
            Me.Tags = tags
            Me.Functions = functions
        End Sub

        Private _tags As TagSet
        Private _user As Security.User
        Private _groupIDs As HashSet(Of Integer)

    End Class

End Namespace
