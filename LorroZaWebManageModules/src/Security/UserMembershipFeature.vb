' Passes a user's group membership changes between a client-side editor script and the user
' target. Load exposes the user's ID. Save hands the target the lists of group IDs to add and
' remove. User service error codes are mapped onto this feature.
Imports LorroZa.Services.Security
Imports LorroZa.Web.UI.FeatureSets
Imports System.Collections.Generic
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Models
Namespace Security
    <MacroEditor(Script:="PDJS.Manage.Users.UserMembershipEditor")>
    <MapServiceErrorCodes(GetType(IUserService), 15)>
    Public Class UserMembershipFeature
        Inherits Feature(Of UserUIO)

#Region " Constructors "
        Public Sub New(ByVal parent As TargetContext)
            MyBase.New(parent)

            ' The view-state ID comes from the fixed key "UserGroups", distinct from the group
            ' feature's "GroupUsers".
            Me.ViewStateId = QueryUtility.GetViewStateId("UserGroups")
        End Sub
#End Region

#Region " Properties "
        Public Property ViewStateId As String
        Public Property UserId As Integer?
        ''' <summary>
        ''' Both lists start empty, so Save passes empty lists rather than Nothing when no
        ''' membership changes arrive.
        ''' </summary>
        Public Property MembershipsToAdd As New List(Of Integer)
        Public Property MembershipsToRemove As New List(Of Integer)
#End Region

#Region " Overrides "
        Public Overrides Sub Load()
            Me.UserId = Me.Target.ID
        End Sub

        Public Overrides Sub Save()
            Me.Target.GroupsAdded = Me.MembershipsToAdd
            Me.Target.GroupsRemoved = Me.MembershipsToRemove
        End Sub
#End Region

    End Class
End Namespace
