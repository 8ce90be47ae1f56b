' Edits a folder's CustomForm. Url maps to the form's URL, and FillViewport maps to its
' IsNavigationHidden flag.
Imports System.ComponentModel.DataAnnotations
Imports Sydatra.Shared.Models

Namespace ExplorerModel.Forms

  Public Class FeatureCustom
    Inherits Common.Feature(Of Core.Explorer.ExplorerFolder)

    <Display(Name:="URL")>
    Public Property Url As String

    Public Property FillViewport As Boolean

    Public Overrides Sub Populate()
      Dim frm As Core.Explorer.CustomForm = Nothing

      frm = CType(Target.Form, Core.Explorer.CustomForm)
      ' FillViewport mirrors IsNavigationHidden, so True means the form hides navigation.
      Me.FillViewport = frm.IsNavigationHidden
      Me.Url = frm.URL

    End Sub

    Public Overrides Sub Save()
      With CType(Target.Form, Core.Explorer.CustomForm)
        .IsNavigationHidden = Me.FillViewport
        .URL = Me.Url
      End With
    End Sub

    Public Overrides Function MeetsLoadConditions() As Boolean
      Return Target IsNot Nothing AndAlso Target.Form IsNot Nothing AndAlso TypeOf Target.Form Is Core.Explorer.CustomForm
    End Function

  End Class

End Namespace
