' Feature that edits a FavoriteList target through a FavoriteListModel. Populate copies the target
' into Data and Save renames the target. Create, acting as the object creator, persists a new list
' from Data.Name and stores its id back into Data.
Imports LorroZa.Models.Common
Imports LorroZa.Core.Security
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Personalization
Imports LorroZa.Core.Utility
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports Sydatra.Core
Imports Sydatra.Core.Validation
Imports LorroZa.Core.Definitions
Imports LorroZa.Web.Shared.Modules
Imports LorroZa.Models.Explorer.Files
Imports LorroZa.Web

Namespace Personalization
    Public Class FeatureGeneral
        Inherits Feature(Of FavoriteList)
        Implements FeaturedObject.IObjectCreator

        Public Sub New()
            MyBase.New()
        End Sub

        Public Property Data As New FavoriteListModel

        Public Overrides Sub Populate()
            ' Without a target, Data stays the empty model created with the field.
            If Me.HasTarget Then
                Me.Data = New FavoriteListModel(Me.Target)
            End If
        End Sub

        ''' <summary>
        ''' Icon is always the fixed value supplied by FavoriteListModel.
        ''' </summary>
        Public Overrides Function GetClientResultData() As Generic.Dictionary(Of String, Object)
            Return New Generic.Dictionary(Of String, Object) From {
                {"id", Me.Data.Id},
                {"name", Me.Data.Name},
                {"icon", Me.Data.Icon}
            }
        End Function

        Public Overrides Sub Save()
            Me.Target.Name = Data.Name
        End Sub

        Public Function Create() As Integer Implements FeaturedObject.IObjectCreator.Create
            Dim folder As New FavoriteList(Me.Data.Name)
            folder.Persist()
            ' Writes the new id into Data before returning it, so GetClientResultData reports the
            ' id of the list just created.
            Me.Data.ID = folder.ID

            Return folder.ID
        End Function

    End Class

End Namespace
