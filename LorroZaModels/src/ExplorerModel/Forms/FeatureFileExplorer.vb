' Edits the explorer mode of a folder's FileExplorerForm. The mode is exposed as the Integer
' RollUp and converted back to FileExplorerMode on save.
Imports System.ComponentModel.DataAnnotations
Imports Sydatra.Shared.Models
Imports LorroZa.Core.Explorer

Namespace ExplorerModel.Forms

  Public Class FeatureFileExplorer
    Inherits Common.Feature(Of Core.Explorer.ExplorerFolder)

    Public Property RollUp As Integer

    Public Overrides Sub Populate()
      Dim frm As Core.Explorer.FileExplorerForm = Nothing

      frm = CType(Target.Form, Core.Explorer.FileExplorerForm)
      Me.RollUp = frm.ExplorerMode

    End Sub

    Public Overrides Sub Save()

      With CType(Target.Form, Core.Explorer.FileExplorerForm)
        ' The Integer is cast to FileExplorerMode without validation, so an undefined number is
        ' stored unchanged.
        .ExplorerMode = CType(Me.RollUp, Core.Explorer.FileExplorerMode)
      End With

    End Sub

    Public Overrides Function MeetsLoadConditions() As Boolean
      Return Target IsNot Nothing AndAlso Target.Form IsNot Nothing AndAlso TypeOf Target.Form Is Core.Explorer.FileExplorerForm
    End Function

  End Class

End Namespace
