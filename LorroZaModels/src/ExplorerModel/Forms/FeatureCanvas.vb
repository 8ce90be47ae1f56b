' Exposes the canvas document of a folder's CanvasForm to the client. HasChanged starts False and
' is reported back together with the document id in the result data.
Imports System.ComponentModel.DataAnnotations
Imports LorroZa.Core
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Explorer

Namespace ExplorerModel.Forms

  Public Class FeatureCanvas
    Inherits Common.Feature(Of ExplorerFolder)

    Public Sub New()
      HasChanged = False
    End Sub

    Public Property HasChanged As Boolean

    Public Function GetDocument() As CanvasDocument
      ' TryCast yields Nothing for a form that is not a CanvasForm, so callers depend on
      ' MeetsLoadConditions having passed first.
      Return TryCast(Target.Form, CanvasForm).Document
    End Function

    Public Overrides Function MeetsLoadConditions() As Boolean
      Return Target IsNot Nothing AndAlso TypeOf Target.Form Is CanvasForm
    End Function

    Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
      Return New Dictionary(Of String, Object) From {
          {"documentId", GetDocument().Id}
      }
    End Function

    ''' <summary>
    ''' Returns the same document id as the init data, plus the HasChanged flag.
    ''' </summary>
    Public Overrides Function GetClientResultData() As Dictionary(Of String, Object)
      Return New Dictionary(Of String, Object) From {
          {"documentId", GetDocument().Id},
          {"hasChanged", HasChanged}
      }
    End Function

  End Class

End Namespace
