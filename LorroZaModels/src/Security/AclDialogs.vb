' Backs two ACL dialogs. AclAdvancedDialog keeps an entity id and two cascade flags. Its Save
' loads that entity and cascades its ACL using the flags, and GetClientInitData sends the
' hasChanges flag given at construction. AclDialog wraps an AclModel built from a securable and
' can replace its entries with a supplied list.
Imports Sydatra.Core.Internals
Imports LorroZa.Core
Imports LorroZa.Core.Security

Namespace Security

    Public Class AclAdvancedDialog

        Public Sub New()
            ' parameterless
        End Sub
        ''' <summary>
        ''' Stores the id only; the entity itself is loaded on demand through Target.
        ''' </summary>
        Public Sub New(id As Integer, hasChanges As Boolean)
            _hasChanges = hasChanges
            Populate(id)
        End Sub

#Region "properties"

        Private _target As EntityBase
        Private _hasChanges As Boolean = False
        Public Property DuringAclCascadeUpdateMatching As Boolean
        Public Property DuringAclCascadeDeleteConflicting As Boolean
        ''' <summary>
        ''' Not cached: each read loads the entity again from TargetID, so TargetID must be set
        ''' before Target or Save is used.
        ''' </summary>
        Public ReadOnly Property Target As EntityBase
            Get
                EnsureTarget()
                Return _target
            End Get
        End Property
        Public Property TargetID As Integer

#End Region

#Region "population"

        Private Sub Populate(id As Integer)
            Me.TargetID = id
        End Sub
        Private Sub EnsureTarget()
            _target = PersistableBase(Of EntityBase, Integer).Load(Me.TargetID)
        End Sub

#End Region

#Region "save"

        Public Sub Save()

            ' save acl
            Me.Target.ACL.Cascade(
                Me.DuringAclCascadeUpdateMatching,
                Me.DuringAclCascadeDeleteConflicting
            )

        End Sub

#End Region

#Region "client init data"

        Public Function GetClientInitData() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {
                {"hasChanges", _hasChanges}
            }
        End Function

#End Region

    End Class

    Public Class AclDialog

        Public Sub New()
            ' parameterless
        End Sub
        Public Sub New(target As ISecurable, Optional aces As List(Of AceModel) = Nothing)
            Populate(target, aces)
        End Sub

#Region "properties"

        Public Property ACL As AclModel

#End Region

#Region "population"

        Private Sub Populate(target As ISecurable, aces As List(Of AceModel))
            Me.ACL = New AclModel(target)
            ' Any non-null list, even an empty one, replaces the entries read from the target's
            ' ACL; Nothing keeps those entries.
            If aces IsNot Nothing Then
                Me.ACL.Aces.Clear()
                Me.ACL.Aces.AddRange(aces)
            End If
        End Sub

#End Region

    End Class

End Namespace
