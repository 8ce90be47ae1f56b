' Toggles whether uploads are allowed on a folder's FileFolderForm. Populate copies the flag from
' the form, and Save writes it back.
Imports System.ComponentModel.DataAnnotations
Imports Sydatra.Shared.Models

Namespace ExplorerModel.Forms

  Public Class FeatureUpload
    Inherits Common.Feature(Of Core.Explorer.ExplorerFolder)

    Public Property AllowUploads As Boolean

    Public Overrides Sub Populate()
      With CType(Target.Form, Core.Explorer.FileFolderForm)
        Me.AllowUploads = .AllowUploads
      End With

    End Sub

    Public Overrides Sub Save()

      ' The cast succeeds only for a FileFolderForm, which MeetsLoadConditions ensures.
      CType(Target.Form, Core.Explorer.FileFolderForm).AllowUploads = Me.AllowUploads

    End Sub

    Public Overrides Function MeetsLoadConditions() As Boolean
      Return Target IsNot Nothing AndAlso Target.Form IsNot Nothing AndAlso TypeOf Target.Form Is Core.Explorer.FileFolderForm
    End Function

  End Class

End Namespace
