' Chooses the HTML template resource of a folder's HtmlTemplateForm. ID holds the resource Guid as
' text. Name is only filled for display and is never saved.
Imports System.ComponentModel.DataAnnotations
Imports Sydatra.Shared.Models

Namespace ExplorerModel.Forms

  Public Class FeatureHtmlTemplate
    Inherits Common.Feature(Of Core.Explorer.ExplorerFolder)

    <Required(ErrorMessage:="An HTML template is required.")>
    <Display(Name:="Name")>
    Public Property ID As String

    Public Property Name As String

    Public Overrides Sub Populate()
      With CType(Target.Form, Core.Explorer.HtmlTemplateForm)
        ' With no resource assigned, ID and Name stay Nothing, which makes the Required check on
        ' ID fail.
        If .Resource IsNot Nothing Then
          Me.ID = .Resource.Id.ToString
          Me.Name = .Resource.Name
        End If
      End With
    End Sub

    Public Overrides Sub Save()
      With CType(Target.Form, Core.Explorer.HtmlTemplateForm)
        Dim resource As Core.Resources.Resource = Nothing
        ' A blank ID leaves the current resource untouched. Guid.Parse throws FormatException on
        ' non-Guid text, and an unknown Guid keeps the existing resource.
        If Not String.IsNullOrWhiteSpace(ID) Then
          resource = Core.Resources.Resource.Load(System.Guid.Parse(ID))
          If resource IsNot Nothing Then
            .Resource = resource
          End If
        End If
      End With
    End Sub

    Public Overrides Function MeetsLoadConditions() As Boolean
      Return Target IsNot Nothing AndAlso Target.Form IsNot Nothing AndAlso TypeOf Target.Form Is Core.Explorer.HtmlTemplateForm
    End Function

  End Class

End Namespace
