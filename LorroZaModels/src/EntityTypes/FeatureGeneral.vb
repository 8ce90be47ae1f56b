' Edits the general fields of an entity type through an EntityTypeModel. Populate copies the
' target into Data and records whether the type is built-in and whether the current user is a
' system administrator. Save writes Data back to the target, and the result data describes the
' type's root folder for the client.
Imports LorroZa.Models.Common
Imports LorroZa.Web
Imports LorroZa.Core
Imports LorroZa.Core.Security
Imports LorroZa.Core.Canvas

Namespace EntityTypes
    Public Class FeatureGeneral
        Inherits Feature(Of EntityType)

        Public Property Data As New EntityTypeModel

        Public Property IsBuiltIn As Boolean

        Public Property IsSystemAdministrator As Boolean

        Public Overrides Sub Populate()
            ' Without a target, Data stays the empty model from the property initializer.
            If Me.HasTarget Then
                Me.Data = New EntityTypeModel(Target)
                Me.IsBuiltIn = Target.IsBuiltIn
                Me.IsSystemAdministrator = User.GetCurrentUser().IsSysAdmin()
            End If
        End Sub

        Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From
                    {
                {"id", Me.Data.ID},
                {"name", Me.Data.Name}
            }
        End Function

        Public Overrides Function GetClientResultData() As Dictionary(Of String, Object)
            Dim folder As New Dictionary(Of String, Object)
            ' When there is no root folder, folder id 0 and False flags are sent.
            Dim hasFolder = Target.RootFolder IsNot Nothing
            folder.Add("id", Data.ID)
            folder.Add("name", Data.Name)
            folder.Add("icon", Data.Icon)
            folder.Add("folderId", If(hasFolder, Target.RootFolder.Id, 0))
            folder.Add("isTab", If(hasFolder, Target.RootFolder.IsTab, False))
            folder.Add("isHidden", If(hasFolder, Target.RootFolder.IsHidden, False))
            Return folder
        End Function

        Public Overrides Sub Save()
            Target.Name = Data.Name
            Target.Icon = Data.Icon
            Target.Description = Data.Description
            Target.IsRoot = Data.IsRoot
            Target.IsShortcut = Data.IsShortcut
            ' The root folder's icon is kept in step with the type's icon.
            If Target.RootFolder IsNot Nothing Then
                Target.RootFolder.Icon = Data.Icon
            End If
            ' The custom ID is set last, so the other fields are already assigned when a duplicate
            ' is reported.
            If Not Target.SetCustomId(Data.CustomID, True) Then
                RuleViolationManager.Throw(Of FeatureGeneral, String)(Me, Function(m) m.Data.CustomID, "The Custom ID of ""{0}"" is already in use by another entity type.", Data.CustomID)
            End If
        End Sub

    End Class
End Namespace
