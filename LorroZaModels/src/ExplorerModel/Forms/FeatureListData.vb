' Exposes a folder's ListDataForm to the client as entity type, document and extension ids. The
' same data is returned on init and on result.
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Explorer

Namespace ExplorerModel.Forms

  Public Class FeatureListData
    Inherits Common.Feature(Of Core.Explorer.ExplorerFolder)

    ''' <summary>
    ''' The form is cast from Target once, on first use of Form, and cached for later reads.
    ''' </summary>
    Private _form As ListDataForm = Nothing

    Public ReadOnly Property Form As Core.Explorer.ListDataForm
      Get
        If _form Is Nothing Then
          _form = CType(Target.Form, ListDataForm)
        End If
        Return _form
      End Get
    End Property

    Public Function GetDocument() As CanvasDocument
      Return TryCast(Target.Form, ListDataForm).Document
    End Function

    Public Overrides Function MeetsLoadConditions() As Boolean
      ' The null-conditional operator covers a Nothing Target, so the type test runs only when a
      ' form exists.
      Return Target?.Form IsNot Nothing AndAlso TypeOf Target.Form Is ListDataForm
    End Function

    Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
      ' Reads Form.Extension.Id directly, so a form with no extension set raises
      ' NullReferenceException here.
      Return New Dictionary(Of String, Object) From {
        {"entityTypeId", Target.EntityType.Id},
        {"documentId", Form.Document.Id},
        {"extensionId", Form.Extension.Id}
      }
    End Function

    Public Overrides Function GetClientResultData() As Dictionary(Of String, Object)
      Return GetClientInitData()
    End Function

  End Class

End Namespace
