' Loads every canvas document by ID, each in its own transaction, so the load logic runs over all
' stored canvases; the loaded objects are discarded.
Imports System.Collections.Generic

Imports Sydatra.Data
Imports Sydatra.Data.Entities

Imports LorroZa.Core.Canvas

Friend NotInheritable Class UpdateCanvasReferencesV1
  Inherits CanvasAction

  Protected Overrides Sub Execute(dal As DAL, name As String)
    'iterate through and validate canvases
    Dim ids As List(Of Guid) = GetDocumentIDs(dal)

    For Each id As Guid In ids
      Using New CoreTransaction
        CanvasDocument.Load(id)
      End Using
    Next id
  End Sub

End Class
