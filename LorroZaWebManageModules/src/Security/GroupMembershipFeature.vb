' Passes a group's membership changes between a client-side editor script and the group target.
' Load exposes the group's ID. Save hands the target the lists of user IDs to add and remove.
' MeetsLoadConditions skips this feature for the Everyone group.
Imports LorroZa.Services.Security
Imports LorroZa.Web.UI.FeatureSets
Imports System.Collections.Generic
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Models
Namespace Security
    <MacroEditor(Script:="PDJS.Manage.Users.GroupMembershipEditor")>
    <MapServiceErrorCodes(GetType(IGroupService), 7)>
    Public Class GroupMembershipFeature
        Inherits Feature(Of GroupUIO)

#Region " Constructors "
        Public Sub New(ByVal parent As TargetContext)
            MyBase.New(parent)

            Me.ViewStateId = QueryUtility.GetViewStateId("GroupUsers")
        End Sub
#End Region

#Region " Properties "
        Public Property ViewStateId As String
        Public Property GroupId As Integer?
        ''' <summary>
        ''' Both lists start empty, so Save passes empty lists rather than Nothing when the editor
        ''' supplies no changes.
        ''' </summary>
        Public Property UsersToAdd As New List(Of Integer)
        Public Property UsersToRemove As New List(Of Integer)
#End Region

#Region " Overrides "
        Public Overrides Sub Load()
            Me.GroupId = Me.Target.ID
        End Sub

        Public Overrides Sub Save()
            Me.Target.UsersAdded = Me.UsersToAdd
            Me.Target.UsersRemoved = Me.UsersToRemove
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            Return Not Me.Target.IsEveryone
        End Function
#End Region

    End Class
End Namespace
